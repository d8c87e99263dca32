' Drives a card payment terminal over an XML message protocol by implementing IItu and reporting
' back to the caller only through events. Each public operation resets the shared ItuResult, opens
' channel 0 on the AeraNetwork object, bumps RequestId and sends one request. While it runs, the
' terminal sends its own device requests (display text, print lines, ask for a choice), and
' Network_MessageReceived answers each of them through e.response. The final reply arrives in
' Network_ResponseReceived, which closes the channel, copies the outcome into ItuResult and raises
' Result. Reconciliation needs a second round trip before Result fires.
Imports System.Xml.Serialization
Imports PELLANOR
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Keeps one operation in flight at a time, because ItuResult and RequestId are shared by all the
''' request methods and both event handlers.
''' </summary>
Public Class ItuAera
    Implements IItu

    Public Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
    Public Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
    Public Event Print As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
    Public Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted

    ''' <summary>
    ''' WithEvents lets the Handles clauses on Network_MessageReceived and Network_ResponseReceived
    ''' attach to this instance without explicit AddHandler calls.
    ''' </summary>
    Private WithEvents Network As AeraNetwork = New AeraNetwork()
    ''' <summary>
    ''' Collects the outcome of the current operation: receipt text from print messages is added
    ''' during the run and the final response sets success, amounts and card data, after which the
    ''' same object is passed to Result.
    ''' </summary>
    Private ItuResult As New ItuResultEventArgs
    ''' <summary>
    ''' Starts at 0 and is increased before each send, so the first request carries RequestID 1;
    ''' Abort reuses the current value to point at the request in flight.
    ''' </summary>
    Private RequestId As Integer

    Public Sub Connect() Implements IItu.Connect
        Network.Connect()
    End Sub

    Public Sub Disconnect() Implements IItu.Disconnect
        Network.Disconnect()
    End Sub

    ''' <summary>
    ''' Amounts are formatted with the invariant culture and two decimals, so 1234.5 is sent as
    ''' "1234.50" with a dot even when the machine's culture uses a decimal comma.
    ''' </summary>
    Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase
        ' A fresh result object is needed so customer receipt text from an earlier operation is
        ' not appended to this one.
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            ' The id is increased before formatting, so the sent RequestID and the stored
            ' RequestId hold the same value, which a later Abort relies on.
            RequestId += 1
            Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""CardPayment"" ApplicationSender=""Galderel""><TotalAmount Currency=""NOK"">{1}</TotalAmount><CashbackAmount>{2}</CashbackAmount></CardServiceRequest>", RequestId, amount.ToString("0.00", System.Globalization.NumberFormatInfo.InvariantInfo), cashBackAmount.ToString("0.00", System.Globalization.NumberFormatInfo.InvariantInfo)))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub


    ''' <summary>
    ''' The amount is sent as its absolute value, so -200 and 200 both become "200.00", and
    ''' transactionId goes into the STAN attribute, the same field Network_ResponseReceived stores
    ''' as InternalReference.
    ''' </summary>
    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""PaymentReversal"" ApplicationSender=""Galderel""><OriginalTransaction STAN=""{1}"" /><TotalAmount Currency=""NOK"">{2}</TotalAmount></CardServiceRequest>", RequestId, transactionId, Math.Abs(amount).ToString("0.00", System.Globalization.NumberFormatInfo.InvariantInfo)))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    ''' <summary>
    ''' ClosePeriod true asks the terminal to close the period; Network_ResponseReceived then
    ''' follows up through ReconciliationReport to fetch the totals.
    ''' </summary>
    Public Sub Reconciliation() Implements IItu.Reconciliation
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            Network.Send(String.Format("<ServiceRequest RequestID=""{0}"" RequestType=""GlobalReconciliation"" ApplicationSender=""Galderel""><PrivateData><ClosePeriod>true</ClosePeriod></PrivateData></ServiceRequest>", RequestId))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    ''' <summary>
    ''' Called only from Network_ResponseReceived after a reconciliation reply without JSON; it does
    ''' not reset ItuResult, so the Success flag and any receipt text from the first round stay in
    ''' place for the final Result.
    ''' </summary>
    Private Sub ReconciliationReport(globalReconciliationID As String)
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            ' ClosePeriod false with the reconciliation id asks for the totals of that period
            ' instead of closing another one.
            Network.Send(String.Format("<ServiceRequest RequestID=""{0}"" RequestType=""GlobalReconciliation"" ApplicationSender=""Galderel""><PrivateData><GlobalReconciliationId>{1}</GlobalReconciliationId><ClosePeriod>false</ClosePeriod></PrivateData></ServiceRequest>", RequestId, globalReconciliationID))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub


    ''' <summary>
    ''' Sends without opening the channel or increasing RequestId, so it can only target the request
    ''' already in flight and carries that request's id.
    ''' </summary>
    Public Sub Abort() Implements IItu.Abort
        Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""AbortRequest"" />", RequestId))
    End Sub

    Public Sub Refund(amount As Decimal) Implements IItu.Refund
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""PaymentRefund"" ApplicationSender=""Galderel""><TotalAmount Currency=""NOK"">{1}</TotalAmount></CardServiceRequest>", RequestId, amount.ToString("0.00", System.Globalization.NumberFormatInfo.InvariantInfo)))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    ''' <summary>
    ''' Sent as a CardActivate request; on success Network_ResponseReceived falls back to
    ''' OriginalAmount when the returned amount text is 0.
    ''' </summary>
    Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""CardActivate"" ApplicationSender=""Galderel""><TotalAmount Currency=""NOK"">{1}</TotalAmount></CardServiceRequest>", RequestId, amount.ToString("0.00", System.Globalization.NumberFormatInfo.InvariantInfo)))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    ''' <summary>
    ''' No amount is sent; the balance comes back in the response's TotalAmount and ends up in
    ''' ItuResult.Amount.
    ''' </summary>
    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""CardBalanceQuery"" ApplicationSender=""Galderel"" />", RequestId))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub XReport() Implements IItu.XReport
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
    End Sub

    ''' <summary>
    ''' The reprinted receipt arrives as PrinterReceipt output messages, so it is collected in
    ''' ItuResult.CustomerReceipt like any other receipt.
    ''' </summary>
    Public Sub LastReceipt() Implements IItu.LastReceipt
        ItuResult = New ItuResultEventArgs()
        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
        Try
            RequestId += 1
            Network.Send(String.Format("<CardServiceRequest RequestID=""{0}"" RequestType=""TicketReprint"" ApplicationSender=""Galderel"" />", RequestId))
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = String.Format("Feil med kommunikasjon med bankterminalen ({0})", ex.Message)
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    ''' <summary>
    ''' Handles requests the terminal sends while an operation runs; a reply is produced by setting
    ''' e.response, and in the unknown-target, unknown-type and exception paths this handler leaves
    ''' it unset.
    ''' </summary>
    Private Sub Network_MessageReceived(sender As Object, e As AeraNetwork.MessageReceivedEventArgs) Handles Network.MessageReceived
        ' Parses the raw message into DeviceRequest, whose nested classes define which XML
        ' attributes and elements are read.
        Dim deserializerMsg As New XmlSerializer(GetType(DeviceRequest))
        Try
            Dim req As DeviceRequest
            Using reader = New StringReader(e.message)
                req = DirectCast(deserializerMsg.Deserialize(reader), DeviceRequest)
            End Using
            ' Output requests either show text on the cashier display or print it; both paths
            ' answer with a Success response that echoes the request's identifiers.
            If req.RequestType = "Output" Then
                If req.Output IsNot Nothing Then
                    Select Case req.Output.OutDeviceTarget
                        Case "CashierDisplay"
                            Dim lines As New List(Of String)
                            ' Blank and whitespace-only lines are dropped, so lines "Insert card",
                            ' "", "Amount 100,00" give a two-line text joined by CR LF.
                            For Each l In req.Output.TextLine
                                If Not String.IsNullOrWhiteSpace(l.Value) Then
                                    lines.Add(l.Value)
                                End If
                            Next
                            RaiseEvent Display(Me, New ItuDisplayEventArgs() With {
                               .text = Join(lines.ToArray(), vbCrLf)
                           })
                            ' The reply copies WorkstationID, RequestID and OutDeviceTarget from
                            ' the request so the terminal can match it to the message it sent.
                            Dim serializer As New XmlSerializer(GetType(DeviceResponse))
                            Dim resp As New DeviceResponse()
                            resp.RequestType = "Output"
                            resp.WorkstationID = req.WorkstationID
                            resp.RequestID = req.RequestID
                            resp.OverallResult = "Success"
                            resp.Output = New DeviceResponseOutput()
                            resp.Output.OutDeviceTarget = req.Output.OutDeviceTarget
                            resp.Output.OutResult = "Success"
                            Using writer = New StringWriterUtf8()
                                serializer.Serialize(writer, resp)
                                e.response = writer.ToString()
                            End Using
                        Case "PrinterReceipt", "Printer"
                            Dim lines As New List(Of String)
                            For Each l In req.Output.TextLine
                                If Not String.IsNullOrWhiteSpace(l.Value) Then
                                    lines.Add(l.Value)
                                End If
                            Next
                            ' PrinterReceipt text is kept for the final result, while Printer text
                            ' is passed to the caller at once as a cashier receipt.
                            If req.Output.OutDeviceTarget = "PrinterReceipt" Then
                                ' Several customer receipt messages in one operation are chained
                                ' with an empty line between them, so receipts "A" then "B" end up
                                ' as "A", blank line, "B".
                                If String.IsNullOrWhiteSpace(ItuResult.CustomerReceipt) Then
                                    ItuResult.CustomerReceipt = Join(lines.ToArray(), vbCrLf)
                                Else
                                    ItuResult.CustomerReceipt += vbCrLf & vbCrLf & Join(lines.ToArray(), vbCrLf)
                                End If
                            Else
                                RaiseEvent Print(Me, New ItuPrintEventArgs() With {
                                                .CashierReceipt = True,
                                                .Text = Join(lines.ToArray(), vbCrLf)
                                                })
                            End If
                            Dim serializer As New XmlSerializer(GetType(DeviceResponse))
                            Dim resp As New DeviceResponse()
                            resp.RequestType = "Output"
                            resp.WorkstationID = req.WorkstationID
                            resp.RequestID = req.RequestID
                            resp.OverallResult = "Success"
                            resp.Output = New DeviceResponseOutput()
                            resp.Output.OutDeviceTarget = req.Output.OutDeviceTarget
                            resp.Output.OutResult = "Success"
                            Using writer = New StringWriterUtf8()
                                serializer.Serialize(writer, resp)
                                e.response = writer.ToString()
                            End Using
                        ' An unknown target is only logged; e.response stays unset, so no device
                        ' response is produced for it.
                        Case Else
                            Try
                                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ukjent OutDeviceTarget: " & req.Output.OutDeviceTarget, 0D, 0, True, Nothing)
                            Catch ex As Exception
                            End Try
                    End Select
                Else
                    ' The raw message is logged with the note so the unexpected request can be
                    ' inspected later.
                    Try
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Blank req.Output" & vbCrLf & vbCrLf & e.message, 0D, 0, True, Nothing)
                    Catch ex As Exception
                    End Try
                End If
            ElseIf req.RequestType = "Input" Then
                ' Input requests list their text in the Output element: lines with a MenuItem
                ' attribute become choices and lines without one become the prompt.
                Dim lines As New List(Of String)
                Dim options As New Dictionary(Of String, String)
                For Each l In req.Output.TextLine
                    If Not String.IsNullOrWhiteSpace(l.Value) Then
                        If Not String.IsNullOrWhiteSpace(l.MenuItem) Then
                            ' Commas in the option text become dots, so "1,5" is offered as "1.5";
                            ' the dictionary maps the offered text back to its MenuItem, and a
                            ' repeated option text makes Add throw, which the outer Catch logs
                            ' without setting a reply.
                            options.Add(l.Value.Replace(",", "."), l.MenuItem)
                        Else
                            lines.Add(l.Value)
                        End If
                    End If
                Next
                Dim e2 As New InputWantedEventArgs()
                e2.ValueType = InputWantedValueType.Option
                e2.Description = Join(lines.ToArray(), vbCrLf)
                ' The offered keys are passed comma-joined, so options "Yes" and "No" arrive as
                ' "Yes,No"; the lookup below succeeds only if the handler replaces Value with
                ' exactly one key.
                e2.Value = Join(New List(Of String)(options.Keys).ToArray(), ",")

                ' The event is raised synchronously, so the handler's choice is already in
                ' e2.Value when the reply is built below.
                RaiseEvent InputWanted(Me, e2)

                Dim serializer As New XmlSerializer(GetType(DeviceResponse))
                Dim resp As New DeviceResponse()
                resp.RequestType = "Input"
                resp.WorkstationID = req.WorkstationID
                resp.RequestID = req.RequestID
                Dim value As String = Nothing
                ' An empty choice or text that is not one of the keys gives Failure; with a single
                ' option "OK" left unchanged, Value "OK" is found and its MenuItem is returned.
                If e2.Value = String.Empty OrElse Not options.TryGetValue(e2.Value, value) Then
                    resp.OverallResult = "Failure"
                    resp.Input = New DeviceResponseInput()
                    resp.Input.InDeviceTarget = req.Input.InDeviceTarget
                    resp.Input.InResult = "Failure"
                    resp.Input.InputValue = New DeviceResponseInputInputValue()
                Else
                    resp.OverallResult = "Success"
                    resp.Input = New DeviceResponseInput()
                    resp.Input.InDeviceTarget = req.Input.InDeviceTarget
                    resp.Input.InResult = "Success"
                    resp.Input.InputValue = New DeviceResponseInputInputValue()
                    resp.Input.InputValue.InNumber = New DeviceResponseInputInputValueInNumber()
                    ' The terminal receives the MenuItem value, not the displayed text, as the
                    ' chosen number.
                    resp.Input.InputValue.InNumber.Value = value
                End If
                Using writer = New StringWriterUtf8()
                    serializer.Serialize(writer, resp)
                    e.response = writer.ToString()
                End Using
            Else
                Try
                    Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ukjent RequestType på DeviceRequest: " & req.RequestType, 0D, 0, True, Nothing)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Logging is wrapped so a logging failure cannot escape the event handler; the raw
            ' message is appended for diagnosis.
            Try
                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbCrLf & vbCrLf & e.message, 0D, 0, True, Nothing)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Handles the final reply to the request sent by one of the public operations; the channel is
    ''' closed first so it is released even when parsing fails.
    ''' </summary>
    Private Sub Network_ResponseReceived(sender As Object, e As AeraNetwork.MessageReceivedEventArgs) Handles Network.ResponseReceived
        Network.CloseChannel0()
        Dim serject As XmlSerializer
        ' Payment-type replies use the CardServiceResponse root, while other replies use
        ' ServiceResponse, which is mapped onto the same class through an overriding root
        ' attribute.
        If e.message.Contains("<CardServiceResponse") Then
            serject = New XmlSerializer(GetType(CardServiceResponse))
        Else
            serject = New XmlSerializer(GetType(CardServiceResponse), New XmlRootAttribute("ServiceResponse"))
        End If
        Try
            Dim resp As CardServiceResponse
            Using reader = New StringReader(e.message)
                resp = DirectCast(serject.Deserialize(reader), CardServiceResponse)
            End Using
            Select Case resp.RequestType
                ' These request types all carry the transaction data in Tender and Terminal, so
                ' one branch fills the result for every one of them.
                Case "CardPayment", "PaymentRefund", "CardBalanceQuery", "TicketReprint", "PaymentReversal", "CardActivate"
                    If resp.OverallResult = "Success" Then
                        ItuResult.Success = True
                        ' A missing TotalAmount element gives 0 instead of throwing, because the
                        ' null-conditional access yields Nothing and If supplies the default.
                        ItuResult.Amount = If(resp.Tender.TotalAmount?.Value, 0D)
                        ' For CardActivate the element text can be 0 while the amount sits in the
                        ' OriginalAmount attribute, so that attribute is used as a second source.
                        If ItuResult.Amount = 0 AndAlso resp.RequestType = "CardActivate" Then
                            ItuResult.Amount = If(resp.Tender.TotalAmount?.OriginalAmount, 0D)
                        End If
                        ItuResult.CardName = resp.Tender.Authorisation.CardCircuit
                        ItuResult.Extra = If(resp.Tender.TotalAmount?.TypAmount, 0D)
                        ' The terminal's STAN is kept as the reference that Reversal later sends
                        ' back in its STAN attribute.
                        ItuResult.InternalReference = resp.Terminal.STAN
                    Else
                        ItuResult.Success = False
                    End If
                Case "GlobalReconciliation"
                    If resp.OverallResult = "Success" Then
                        ItuResult.Success = True
                        ' The first reconciliation reply carries only an id; without JSON a second
                        ' request fetches the totals for that id.
                        If resp.PrivateData.JSON Is Nothing Then
                            ReconciliationReport(resp.PrivateData.GlobalReconciliationID)
                            ' Returning here skips raising Result, so the caller sees a single
                            ' Result, raised when the report reply with JSON arrives.
                            Return
                        Else
                            ' The JSON totals are read with Json.NET into the CardTotalJson
                            ' classes below.
                            Dim ct = JsonConvert.DeserializeObject(Of CardTotalJson)(resp.PrivateData.JSON)
                            ItuResult.CardTotals = New List(Of ItuCardTotal)
                            Dim totalTotalAmount As Decimal = 0
                            ' Amount adds up each currency group's total, while totalTotalAmount
                            ' adds up the per-card amounts; groups of 500 and 300 with cards 450
                            ' and 300 give 800 against 750 and a log entry.
                            For Each gr In ct.gr
                                ItuResult.Amount += gr.Currency.amount
                                If gr.Currency.card IsNot Nothing Then
                                    For Each card In gr.Currency.card
                                        Dim t As New ItuCardTotal()
                                        ' Card ids holding a colon keep only the second part, so
                                        ' "A:B" becomes "B" and "A:B:C" also becomes "B".
                                        If card.id.Contains(":") Then
                                            t.CardName = card.id.Split(":"c)(1)
                                        Else
                                            t.CardName = card.id
                                        End If
                                        t.TotalAmount = card.amount
                                        totalTotalAmount += card.amount
                                        ItuResult.CardTotals.Add(t)
                                    Next
                                End If
                            Next
                            If ItuResult.Amount <> totalTotalAmount Then
                                Try
                                    Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Sum av beløp på oppgjør stemte ikke med totalen på oppgjøret fra bankterminal.", 0D, 0, True, Nothing)
                                Catch ex1 As Exception

                                End Try
                            End If
                            ' The settlement text lists only the cards of the first currency group
                            ' and passes 0 as the extra amount, so its gratuity line is not
                            ' printed from this call.
                            ItuResult.CustomerReceipt = GetSettleText(resp.Terminal.TerminalID, resp.PrivateData.GlobalReconciliationID, Now, ItuResult.Amount, ct.gr(0).Currency.card, 0)
                        End If
                    Else
                        ItuResult.Success = False
                    End If
                Case Else
                    Try
                        Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ukjent RequestType på CardServiceResponse: " & resp.RequestType, 0D, 0, True, Nothing)
                    Catch ex As Exception
                    End Try
            End Select
        Catch ex As Exception
            ' Any parse or missing-element error in the reply ends as a failed result, which is
            ' still raised below so the caller is not left waiting.
            ItuResult.Success = False
            Try
                Log.WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbCrLf & vbCrLf & e.message, 0D, 0, True, Nothing)
            Catch ex2 As Exception
            End Try
        End Try
        ' Reached on every path except the first reconciliation round, which returns early.
        RaiseEvent Result(Me, ItuResult)
    End Sub
    ''' <summary>
    ''' Builds a plain text settlement receipt: terminal, timestamp, batch id and total, then a
    ''' block per card with one line per debit, reversal, cashback or credit figure that is present.
    ''' </summary>
    Private Function GetSettleText(terminalId As String, batchId As String, datetime As Date, amount As Decimal, cardTotals As CardInfo(), gratuityAmount As Decimal) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("Terminal " & terminalId)
        sb.AppendLine()
        ' The "G" format uses the current culture's short date and long time pattern.
        sb.AppendLine(datetime.ToString("G"))
        sb.AppendLine()
        sb.AppendLine("Oppgjør " & batchId)
        sb.AppendLine()
        ' The "n" format adds group separators and two decimals in the current culture, for
        ' example 12345.5 as "12,345.50" under an English culture.
        sb.AppendLine("Totalt: " & amount.ToString("n"))
        If cardTotals IsNot Nothing AndAlso cardTotals.Length > 0 Then
            For Each ct In cardTotals
                sb.AppendLine()
                ' Name is left-aligned in 20 characters, count right-aligned in 3 and amount
                ' right-aligned in 10, so a card "X" with 3 items and 1500 lines up as a column
                ' under the previous entries.
                sb.AppendLine(String.Format("{0,-20} {1,3} {2,10:n}", ct.id, ct.count, ct.amount))
                sb.AppendLine("-----------------------------------")
                If ct.acq IsNot Nothing Then
                    For Each ai In ct.acq
                        If ai.debit IsNot Nothing Then
                            sb.AppendLine(String.Format("{0,-20} {1,3} {2,10:n}", "Debit", ai.debit.count, ai.debit.amount))
                        End If
                        If ai.debitreverse IsNot Nothing Then
                            sb.AppendLine(String.Format("{0,-20} {1,3} {2,10:n}", "Debit reverse", ai.debitreverse.count, ai.debitreverse.amount))
                        End If
                        If ai.cashback IsNot Nothing Then
                            sb.AppendLine(String.Format("{0,-20} {1,3} {2,10:n}", "Cashback", ai.cashback.count, ai.cashback.amount))
                        End If
                        If ai.credit IsNot Nothing Then
                            sb.AppendLine(String.Format("{0,-20} {1,3} {2,10:n}", "Credit", ai.credit.count, ai.credit.amount))
                        End If
                        If ai.creditreverse IsNot Nothing Then
                            sb.AppendLine(String.Format("{0,-14} {1,2} {2,10:n}", "Credit reverse", ai.creditreverse.count, ai.creditreverse.amount))
                        End If
                    Next
                End If
            Next
        End If
        If gratuityAmount <> 0D Then
            sb.AppendLine()
            sb.AppendLine("(Herav ekstra " & gratuityAmount.ToString("n") & ")")
        End If
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Shapes for the reconciliation JSON; Json.NET matches property names to JSON keys without
    ''' regard to case.
    ''' </summary>
    Public Class CardTotalJson
        Public Property gr As CardGroup()
    End Class
    Public Class CardGroup
        Public Property Currency As CurrencyInfo
    End Class
    ''' <summary>
    ''' One currency group with its overall count and amount and the per-card breakdown that
    ''' Network_ResponseReceived sums separately.
    ''' </summary>
    Public Class CurrencyInfo
        Public Property id As String
        Public Property count As Integer
        Public Property amount As Decimal
        Public Property card As CardInfo()
    End Class
    ''' <summary>
    ''' Per-card totals; acq holds the per-acquirer figures printed under the card in GetSettleText.
    ''' </summary>
    Public Class CardInfo
        Public Property id As String
        Public Property count As Integer
        Public Property amount As Decimal
        Public Property acq As acqInfo()
    End Class
    Public Class acqInfo
        Public Property id As String
        Public Property debit As CountAmount
        Public Property cashback As CountAmount
        Public Property debitreverse As CountAmount
        Public Property credit As CountAmount
        Public Property creditreverse As CountAmount
    End Class
    ''' <summary>
    ''' Json.NET also fills public fields, so count and amount are read from the JSON like
    ''' properties.
    ''' </summary>
    Public Class CountAmount
        Public count As Integer
        Public amount As Decimal
    End Class
    ''' <summary>
    ''' A request sent by the terminal; the three identifier values are XML attributes and Output or
    ''' Input are child elements.
    ''' </summary>
    Public Class DeviceRequest
        <XmlAttribute> Public Property WorkstationID As String
        <XmlAttribute> Public RequestID As String
        <XmlAttribute> Public Property RequestType As String
        Public Property Output As DeviceRequestOutput
        Public Property Input As DeviceRequestInput
    End Class
    Public Class DeviceRequestOutput
        <XmlAttribute> Public Property OutDeviceTarget As String
        ''' <summary>
        ''' XmlElement on the array maps repeated TextLine elements directly under Output, without a
        ''' wrapping element.
        ''' </summary>
        <XmlElement("TextLine")> Public Property TextLine As DeviceRequestOutputTextLine()
    End Class
    Public Class DeviceRequestOutputTextLine
        ''' <summary>
        ''' The line text is the element content, and MenuItem, when present, marks the line as a
        ''' selectable option.
        ''' </summary>
        <XmlText> Public Value As String
        <XmlAttribute> Public MenuItem As String
    End Class
    Public Class DeviceRequestInput
        <XmlAttribute> Public Property InDeviceTarget As String
        <XmlElement("Command")> Public Property Command As DeviceRequestInputCommand()
    End Class
    Public Class DeviceRequestInputCommand
        <XmlAttribute> Public Property TimeOut As String
        <XmlText> Public Value As String
    End Class
    ''' <summary>
    ''' The reply to a device request; Output or Input is filled depending on the request type, and
    ''' XmlSerializer leaves out the one that stays Nothing.
    ''' </summary>
    Public Class DeviceResponse
        <XmlAttribute> Public Property RequestType As String
        <XmlAttribute> Public Property WorkstationID As String
        <XmlAttribute> Public Property RequestID As String
        <XmlAttribute> Public Property OverallResult As String
        Public Property Output As DeviceResponseOutput
        Public Property Input As DeviceResponseInput
    End Class
    Public Class DeviceResponseOutput
        <XmlAttribute> Public OutDeviceTarget As String
        <XmlAttribute> Public OutResult As String
    End Class
    Public Class DeviceResponseInput
        <XmlAttribute> Public InDeviceTarget As String
        <XmlAttribute> Public InResult As String
        Public InputValue As DeviceResponseInputInputValue
    End Class
    Public Class DeviceResponseInputInputValue
        Public InNumber As DeviceResponseInputInputValueInNumber
    End Class
    ''' <summary>
    ''' The chosen MenuItem value is written as the text content of InNumber.
    ''' </summary>
    Public Class DeviceResponseInputInputValueInNumber
        <XmlText> Public Value As String
    End Class
    ''' <summary>
    ''' Used for both the CardServiceResponse and ServiceResponse roots, so elements absent from a
    ''' reply stay Nothing.
    ''' </summary>
    Public Class CardServiceResponse
        <XmlAttribute> Public RequestType As String
        <XmlAttribute> Public WorkstationID As String
        <XmlAttribute> Public RequestID As String
        <XmlAttribute> Public OverallResult As String
        Public Terminal As CardServiceResponseTerminal
        Public Property Tender As CardServiceResponseTender
        Public PrivateData As CardServiceResponsePrivateData
    End Class
    Public Class CardServiceResponseTerminal
        <XmlAttribute> Public TerminalID As String
        <XmlAttribute> Public STAN As String
    End Class
    Public Class CardServiceResponseTender
        Public Property TotalAmount As CardServiceResponseTenderTotalAmount
        Public Authorisation As CardServiceResponseTenderAuthorisation
    End Class
    ''' <summary>
    ''' Attributes typed as Decimal are parsed by XmlSerializer in invariant XML number format, and
    ''' an absent attribute leaves the field at 0.
    ''' </summary>
    Public Class CardServiceResponseTenderTotalAmount
        <XmlAttribute> Public OriginalAmount As Decimal
        <XmlAttribute> Public PaymentAmount As Decimal
        <XmlAttribute> Public CashBackAmount As Decimal
        <XmlAttribute> Public TypAmount As Decimal
        <XmlAttribute> Public Currency As String
        ''' <summary>
        ''' The element text is the transaction amount read first by Network_ResponseReceived.
        ''' </summary>
        <XmlText> Public Value As Decimal
    End Class
    Public Class CardServiceResponseTenderAuthorisation
        <XmlAttribute> Public CardCircuit As String
        <XmlAttribute> Public CardCircuitCode As String
    End Class
    Public Class CardServiceResponsePrivateData
        Public TransactionGuid As String
        Public GlobalReconciliationID As String
        ''' <summary>
        ''' Holds the totals as a JSON string embedded in the XML; when it is Nothing the reply only
        ''' opened a reconciliation and a report must be requested.
        ''' </summary>
        Public JSON As String
    End Class

End Class
