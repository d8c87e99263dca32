' Drives a card payment terminal through XML messages sent over an AeraNetwork connection. Each
' public operation resets the shared ItuResult, opens channel 0 and sends one request carrying a
' new RequestId. The answer arrives later in Network_ResponseReceived, which closes the channel,
' fills ItuResult and raises Result. While a request runs, the terminal can send its own display,
' print and menu requests to Network_MessageReceived. That handler raises Display, Print or
' InputWanted, writes the XML reply into the event args, and collects customer-receipt text in the
' same ItuResult. A reconciliation answer without totals triggers a second report request; the
' JSON totals from the terminal are then parsed into the nested classes and formatted by
' GetSettleText.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class ItuAera
    Implements IItu

#Region "Other classes"

    ''' <summary>
    ''' Shape of the reconciliation totals carried as a JSON string in PrivateData.JSON; Json.NET
    ''' fills these classes by matching member names such as gr, id, count, amount, card and acq.
    ''' </summary>
    Public Class CardTotalJson
        Public Property gr() As CardGroup()
    End Class

    Public Class CardGroup
        Public Property Currency As CurrencyInfo
    End Class

    Public Class CurrencyInfo
        Public Property id As String
        Public Property count As Integer
        Public Property amount As Decimal
        Public Property card As CardInfo()
    End Class

    Public Class CardInfo
        Public Property id As String
        Public Property count As Integer
        Public Property amount As Decimal
        Public Property acq As acqInfo()
    End Class

    ''' <summary>
    ''' Breakdown per acquirer; any of the five counters may be missing from the JSON and stays
    ''' Nothing, which GetSettleText checks before printing each row.
    ''' </summary>
    Public Class acqInfo
        Public Property id As String
        Public Property debit As CountAmount
        Public Property cashback As CountAmount
        Public Property debitreverse As CountAmount
        Public Property credit As CountAmount
        Public Property creditreverse As CountAmount
    End Class

    ''' <summary>
    ''' Public fields rather than properties; Json.NET fills both.
    ''' </summary>
    Public Class CountAmount
        Public count As Integer
        Public amount As Decimal
    End Class

#End Region

    ''' <summary>
    ''' Request the terminal sends to this side, read in Network_MessageReceived; WorkstationID and
    ''' RequestID are copied into the DeviceResponse so the terminal can match the reply.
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
        ''' XmlElement with an array makes each TextLine a repeated child directly under Output,
        ''' with no wrapping element; Command under Input works the same way.
        ''' </summary>
        <XmlElement("TextLine")> Public Property TextLine As DeviceRequestOutputTextLine()
    End Class

    Public Class DeviceRequestOutputTextLine
        ''' <summary>
        ''' The element body is the line text; MenuItem is set only on lines that are choices in an
        ''' Input request.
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
    ''' Reply serialized into e.response; the handler sets OverallResult and the Output or Input
    ''' part to Success or Failure.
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

    Public Class DeviceResponseInputInputValueInNumber
        <XmlText> Public Value As String
    End Class

    ''' <summary>
    ''' Final answer to a request; the same class reads both CardServiceResponse and ServiceResponse
    ''' roots, with Network_ResponseReceived overriding the root name for the latter.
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
        ''' <summary>
        ''' STAN becomes InternalReference on success, the value Reversal later sends as the
        ''' original transaction.
        ''' </summary>
        <XmlAttribute> Public STAN As String
    End Class

    Public Class CardServiceResponseTender
        Public Property TotalAmount As CardServiceResponseTenderTotalAmount
        Public Authorisation As CardServiceResponseTenderAuthorisation
    End Class

    Public Class CardServiceResponseTenderTotalAmount
        <XmlAttribute> Public OriginalAmount As Decimal
        <XmlAttribute> Public PaymentAmount As Decimal
        <XmlAttribute> Public CashBackAmount As Decimal
        ''' <summary>
        ''' Value, the element text, becomes the result amount and TypAmount becomes Extra;
        ''' OriginalAmount is used only as a fallback for CardActivate.
        ''' </summary>
        <XmlAttribute> Public TypAmount As Decimal
        <XmlAttribute> Public Currency As String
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
        ''' When JSON is absent from a successful reconciliation, GlobalReconciliationID is used to
        ''' ask for the report that carries it.
        ''' </summary>
        Public JSON As String
    End Class

    Public Event Display As EventHandler(Of ItuDisplayEventArgs) Implements IItu.Display
    Public Event Result As EventHandler(Of ItuResultEventArgs) Implements IItu.Result
    Public Event [Print] As EventHandler(Of ItuPrintEventArgs) Implements IItu.Print
    Public Event InputWanted As EventHandler(Of InputWantedEventArgs) Implements IItu.InputWanted
    Public Property Host As String Implements IItu.Host
    Public Property PoiId As String Implements IItu.PoiId
    Public Property Ip As Boolean Implements IItu.Ip
    Public Property BaudRate As Integer Implements IItu.BaudRate
    Public Property ComPort As Integer Implements IItu.ComPort
    Public Property OperatorId As Integer Implements IItu.OperatorId

    ''' <summary>
    ''' Owns the terminal connection; its MessageReceived and ResponseReceived events are handled
    ''' below through WithEvents.
    ''' </summary>
    Private WithEvents Network As New AeraNetwork
    ''' <summary>
    ''' Current result.
    ''' </summary>
    Private ItuResult As New ItuResultEventArgs
    ''' <summary>
    ''' Incremented before each send, so the first request carries 1; Abort sends the current value
    ''' unchanged, the id of the last request sent.
    ''' </summary>
    Private RequestId As Integer

    Public Sub Connect() Implements IItu.Connect
        Network.Connect()
    End Sub

    Public Sub Disconnect() Implements IItu.Disconnect
        Network.Disconnect()
    End Sub

    Public Sub Purchase(amount As Decimal, cashBackAmount As Decimal) Implements IItu.Purchase
        ' A fresh result per operation is needed because receipt text from MessageReceived and the
        ' values from the response handler both land in ItuResult; reusing it would carry over an
        ' earlier receipt or amount.
        ItuResult = New ItuResultEventArgs

        Try
            ' If opening fails, Result is raised with the message and execution continues to the
            ' send below; on success the channel is closed again by Network_ResponseReceived or by
            ' the Catch of the send.
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            ' Invariant "0.00" gives 1234.50 for 1234.5, with a dot and no group separator on any
            ' machine culture; cashback is always sent, as 0.00 when there is none.
            Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""CardPayment"" ApplicationSender=""Galderel""><TotalAmount Currency=""NOK"">{amount.ToString("0.00", Globalization.NumberFormatInfo.InvariantInfo)}</TotalAmount><CashbackAmount>{cashBackAmount.ToString("0.00", Globalization.NumberFormatInfo.InvariantInfo)}</CashbackAmount></CardServiceRequest>")
        Catch ex As Exception
            ' No response will arrive after a failed send, so the channel is closed here instead
            ' of in Network_ResponseReceived.
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub Reversal(transactionId As String, amount As Decimal) Implements IItu.Reversal
        ItuResult = New ItuResultEventArgs

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            ' Math.Abs lets callers pass the amount negative: -150 and 150 both send 150.00.
            Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""PaymentReversal"" ApplicationSender=""Galderel""><OriginalTransaction STAN=""{transactionId}"" /><TotalAmount Currency=""NOK"">{Math.Abs(amount).ToString("0.00", Globalization.NumberFormatInfo.InvariantInfo)}</TotalAmount></CardServiceRequest>")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub Reconciliation() Implements IItu.Reconciliation
        ItuResult = New ItuResultEventArgs

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            ' ClosePeriod true closes the period on the terminal; the totals come back in the
            ' response, or through ReconciliationReport when that response has no JSON.
            Network.Send($"<ServiceRequest RequestID=""{RequestId}"" RequestType=""GlobalReconciliation"" ApplicationSender=""Galderel""><PrivateData><ClosePeriod>true</ClosePeriod></PrivateData></ServiceRequest>")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    ''' <summary>
    ''' Second step of reconciliation, called only from Network_ResponseReceived; it keeps the
    ''' current ItuResult, so the Success set by the first response carries into the final Result.
    ''' ClosePeriod false asks for the totals of the given id without closing another period.
    ''' </summary>
    Private Sub ReconciliationReport(globalReconciliationID As String)

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            Network.Send($"<ServiceRequest RequestID=""{RequestId}"" RequestType=""GlobalReconciliation"" ApplicationSender=""Galderel""><PrivateData><GlobalReconciliationId>{globalReconciliationID}</GlobalReconciliationId><ClosePeriod>false</ClosePeriod></PrivateData></ServiceRequest>")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub Abort() Implements IItu.Abort
        ' Opens no channel and has no Try, so a send error goes straight to the caller.
        Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""AbortRequest"" />")
    End Sub

    Public Sub Refund(amount As Decimal) Implements IItu.Refund
        ItuResult = New ItuResultEventArgs

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""PaymentRefund"" ApplicationSender=""Galderel""><TotalAmount Currency=""NOK"">{amount.ToString("0.00", Globalization.NumberFormatInfo.InvariantInfo)}</TotalAmount></CardServiceRequest>")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub Deposit(amount As Decimal) Implements IItu.Deposit
        ItuResult = New ItuResultEventArgs

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            ' Gift card top-up goes out as CardActivate; its response may carry the amount in
            ' OriginalAmount rather than the element text, which Network_ResponseReceived handles.
            Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""CardActivate"" ApplicationSender=""Galderel""><TotalAmount Currency=""NOK"">{amount.ToString("0.00", Globalization.NumberFormatInfo.InvariantInfo)}</TotalAmount></CardServiceRequest>")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
        ItuResult = New ItuResultEventArgs

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            ' No amount is sent; the balance comes back in TotalAmount and ends up in
            ' ItuResult.Amount.
            Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""CardBalanceQuery"" ApplicationSender=""Galderel"" />")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub

    Public Sub XReport() Implements IItu.XReport
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
    End Sub

    Public Sub LastReceipt() Implements IItu.LastReceipt
        ItuResult = New ItuResultEventArgs

        Try
            Network.OpenChannel0()
        Catch ex As Exception
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try

        Try
            RequestId += 1
            Network.Send($"<CardServiceRequest RequestID=""{RequestId}"" RequestType=""TicketReprint"" ApplicationSender=""Galderel"" />")
        Catch ex As Exception
            Network.CloseChannel0()
            ItuResult.ErrorMessage = $"Feil med kommunikasjon med bankterminalen ({ex.Message})"
            RaiseEvent Result(Me, ItuResult)
        End Try
    End Sub


    ''' <summary>
    ''' Answers the terminal's own requests while a transaction runs, by setting e.response to a
    ''' serialized DeviceResponse. Branches that only log leave e.response unset, and any exception,
    ''' including a parse failure, is logged with the raw message.
    ''' </summary>
    Private Sub Network_MessageReceived(sender As Object, e As AeraNetwork.MessageReceivedEventArgs) Handles Network.MessageReceived

        Dim ser As New XmlSerializer(GetType(DeviceRequest))
        Try
            Dim res As DeviceRequest
            Using sr As New IO.StringReader(e.message)
                res = CType(ser.Deserialize(sr), DeviceRequest)
            End Using

            ' Output asks to show or print text and Input asks for a choice; any other type is
            ' logged and left unanswered.
            If res.RequestType = "Output" Then
                If res.Output IsNot Nothing Then

                    Select Case res.Output.OutDeviceTarget
                        Case "CashierDisplay"
                            Dim list As New List(Of String)

                            ' Blank lines are dropped, so TextLines "A", "" and "B" show as "A"
                            ' CRLF "B".
                            For Each tl In res.Output.TextLine
                                If Not String.IsNullOrWhiteSpace(tl.Value) Then
                                    list.Add(tl.Value)
                                End If
                            Next

                            ' The terminal is answered Success right after the event returns,
                            ' whatever the handler did with the text.
                            RaiseEvent Display(Me, New ItuDisplayEventArgs With {.text = Join(list.ToArray, vbCrLf)})

                            Dim ser2 As New XmlSerializer(GetType(DeviceResponse))
                            Dim res2 As New DeviceResponse With {
                                .RequestType = "Output",
                                .WorkstationID = res.WorkstationID,
                                .RequestID = res.RequestID,
                                .OverallResult = "Success",
                                .Output = New DeviceResponseOutput With {
                                    .OutDeviceTarget = res.Output.OutDeviceTarget,
                                    .OutResult = "Success"
                                }
                            }

                            Using sw As New PELLANOR.StringWriterUtf8
                                ser2.Serialize(sw, res2)
                                e.response = sw.ToString
                            End Using
                        Case "PrinterReceipt", "Printer"
                            Dim list As New List(Of String)


                            For Each tl In res.Output.TextLine
                                If Not String.IsNullOrWhiteSpace(tl.Value) Then
                                    list.Add(tl.Value)
                                End If
                            Next

                            ' PrinterReceipt text is not printed here; it accumulates in
                            ' CustomerReceipt and reaches the caller with Result, two receipts "X"
                            ' and "Y" giving "X" CRLF CRLF "Y". Printer text goes out at once
                            ' through Print, flagged as a cashier receipt.
                            If res.Output.OutDeviceTarget = "PrinterReceipt" Then
                                If String.IsNullOrWhiteSpace(ItuResult.CustomerReceipt) Then
                                    ItuResult.CustomerReceipt = Join(list.ToArray, vbCrLf)
                                Else
                                    ItuResult.CustomerReceipt += vbCrLf & vbCrLf & Join(list.ToArray, vbCrLf)
                                End If
                            Else
                                RaiseEvent [Print](Me, New ItuPrintEventArgs With {.CashierReceipt = True, .Text = Join(list.ToArray, vbCrLf)})
                            End If

                            Dim ser2 As New XmlSerializer(GetType(DeviceResponse))
                            Dim res2 As New DeviceResponse With {
                                .RequestType = "Output",
                                .WorkstationID = res.WorkstationID,
                                .RequestID = res.RequestID,
                                .OverallResult = "Success",
                                .Output = New DeviceResponseOutput With {
                                    .OutDeviceTarget = res.Output.OutDeviceTarget,
                                    .OutResult = "Success"
                                }
                            }

                            Using sw As New PELLANOR.StringWriterUtf8
                                ser2.Serialize(sw, res2)
                                e.response = sw.ToString
                            End Using
                        Case Else
                            Try
                                ' Unknown targets are only logged and get no reply; WriteLog
                                ' errors are swallowed so logging cannot break the exchange.
                                WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ukjent OutDeviceTarget: " & res.Output.OutDeviceTarget)
                            Catch
                                ' At least we tried...
                            End Try
                    End Select
                Else
                    Try
                        WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Blank req.Output" & vbCrLf & vbCrLf & e.message)
                    Catch
                        ' At least we tried...
                    End Try
                End If
            ElseIf res.RequestType = "Input" Then
                ' Lines with a MenuItem are options keyed by their text, the others form the
                ' prompt. Commas become dots because all options reach InputWanted as one
                ' comma-joined string, so "A,B" with MenuItem 3 is offered as "A.B". Two options
                ' with the same text make Add throw, which the outer Catch logs.
                Dim list As New List(Of String)
                Dim items As New Dictionary(Of String, String)
                For Each tl In res.Output.TextLine
                    If Not String.IsNullOrWhiteSpace(tl.Value) Then
                        If Not String.IsNullOrWhiteSpace(tl.MenuItem) Then
                            items.Add(tl.Value.Replace(",", "."), tl.MenuItem)
                        Else
                            list.Add(tl.Value)
                        End If
                    End If
                Next

                ' RaiseEvent is synchronous, so the handler must put the chosen option text into
                ' args.Value before returning; it is read back right after.
                Dim args As New InputWantedEventArgs With {
                    .ValueType = InputWantedValueType.Option,
                    .Description = Join(list.ToArray, vbCrLf),
                    .Value = Join(New List(Of String)(items.Keys).ToArray, ",")
                }

                RaiseEvent InputWanted(Me, args)

                Dim ser2 As New XmlSerializer(GetType(DeviceResponse))
                Dim res2 As New DeviceResponse With {
                    .RequestType = "Input",
                    .WorkstationID = res.WorkstationID,
                    .RequestID = res.RequestID
                }

                Dim menuitem As String = Nothing
                ' An empty or unknown choice answers Failure with an empty InputValue; a match
                ' answers Success with the option's MenuItem, so choosing "A.B" returns 3 in
                ' InNumber.
                If args.Value = String.Empty OrElse Not items.TryGetValue(args.Value, menuitem) Then
                    res2.OverallResult = "Failure"
                    res2.Input = New DeviceResponseInput With {
                        .InDeviceTarget = res.Input.InDeviceTarget,
                        .InResult = "Failure",
                        .InputValue = New DeviceResponseInputInputValue
                    }
                Else
                    res2.OverallResult = "Success"
                    res2.Input = New DeviceResponseInput With {
                        .InDeviceTarget = res.Input.InDeviceTarget,
                        .InResult = "Success",
                        .InputValue = New DeviceResponseInputInputValue With {
                            .InNumber = New DeviceResponseInputInputValueInNumber With {
                                .Value = menuitem
                            }
                        }
                    }
                End If

                Using sw As New PELLANOR.StringWriterUtf8()
                    ser2.Serialize(sw, res2)
                    e.response = sw.ToString
                End Using
            Else
                Try
                    WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ukjent RequestType på DeviceRequest: " & res.RequestType)
                Catch
                    ' At least we tried...
                End Try
            End If
        Catch ex As Exception
            Try
                WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbCrLf & vbCrLf & e.message)
            Catch
                ' At least we tried...
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Handles the final response to a request sent by one of the public operations and raises
    ''' Result once at the end, except when reconciliation needs the follow-up report.
    ''' </summary>
    Private Sub Network_ResponseReceived(sender As Object, e As AeraNetwork.MessageReceivedEventArgs) Handles Network.ResponseReceived
        ' Closing first releases the channel even when parsing below fails.
        Network.CloseChannel0()

        Dim ser As XmlSerializer
        ' Card requests are answered with a CardServiceResponse root and service requests with
        ' ServiceResponse; one class reads both by overriding the root name.
        If e.message.Contains("<CardServiceResponse") Then
            ser = New XmlSerializer(GetType(CardServiceResponse))
        Else
            ser = New XmlSerializer(GetType(CardServiceResponse), New XmlRootAttribute("ServiceResponse"))
        End If

        Try
            Dim res As CardServiceResponse
            Using sr As New IO.StringReader(e.message)
                res = CType(ser.Deserialize(sr), CardServiceResponse)
            End Using

            Select Case res.RequestType
                Case "CardPayment", "PaymentRefund", "CardBalanceQuery", "TicketReprint", "PaymentReversal", "CardActivate"
                    If res.OverallResult = "Success" Then
                        ItuResult.Success = True
                        ' A missing TotalAmount gives 0, but a missing Tender, Authorisation or
                        ' Terminal throws and the outer Catch turns the result into Success False.
                        ItuResult.Amount = If(res.Tender.TotalAmount?.Value, 0D)

                        ' A top-up answered with element text 0 and OriginalAmount 500 reports
                        ' 500.
                        If ItuResult.Amount = 0D AndAlso res.RequestType = "CardActivate" Then
                            ItuResult.Amount = If(res.Tender.TotalAmount?.OriginalAmount, 0D)
                        End If

                        ItuResult.CardName = res.Tender.Authorisation.CardCircuit
                        ItuResult.Extra = If(res.Tender.TotalAmount?.TypAmount, 0D)
                        ItuResult.InternalReference = res.Terminal.STAN

                    Else
                        ItuResult.Success = False
                    End If

                Case "GlobalReconciliation"
                    If res.OverallResult = "Success" Then
                        ItuResult.Success = True

                        If res.PrivateData.JSON Is Nothing Then
                            ' Return skips RaiseEvent Result, so the caller hears back only when
                            ' the report response comes through this handler; ReconciliationReport
                            ' reopens the channel closed above.
                            ReconciliationReport(res.PrivateData.GlobalReconciliationID)
                            Return
                        End If

                        Dim jsonResult As CardTotalJson = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CardTotalJson)(res.PrivateData.JSON)
                        ItuResult.CardTotals = New List(Of ItuCardTotal)

                        Dim cardSummary As Decimal = 0
                        ' Amount sums each currency group's total and cardSummary each card's
                        ' amount across all groups; a group of 1000 with cards 600 and 400
                        ' matches, and a mismatch is only logged.
                        For Each gr In jsonResult.gr
                            ItuResult.Amount += gr.Currency.amount

                            If gr.Currency.card IsNot Nothing Then
                                For Each card In gr.Currency.card
                                    Dim ituCardTotal As New ItuCardTotal
                                    ' Only the part after the first colon is kept: "abc:def"
                                    ' becomes "def" and "a:b:c" becomes "b".
                                    If card.id.Contains(":") Then
                                        ituCardTotal.CardName = card.id.Split(":"c)(1)
                                    Else
                                        ituCardTotal.CardName = card.id
                                    End If

                                    ituCardTotal.TotalAmount = card.amount
                                    cardSummary += card.amount

                                    ItuResult.CardTotals.Add(ituCardTotal)
                                Next
                            End If
                        Next

                        If ItuResult.Amount <> cardSummary Then
                            Try
                                WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Sum av beløp på oppgjør stemte ikke med totalen på oppgjøret fra bankterminal.")
                            Catch ex As Exception
                                ' At least we tried...
                            End Try
                        End If

                        ' The receipt lists cards from the first currency group only, while the
                        ' total covers all groups; gratuity is passed as 0, so its line is left
                        ' out. An empty or missing gr makes this throw, which the Catch below
                        ' handles.
                        ItuResult.CustomerReceipt = GetSettleText(res.Terminal.TerminalID, res.PrivateData.GlobalReconciliationID, Now, ItuResult.Amount, jsonResult.gr(0).Currency.card, 0)

                    Else
                        ItuResult.Success = False
                    End If

                Case Else
                    Try
                        WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Ukjent RequestType på CardServiceResponse: " & res.RequestType)
                    Catch ex As Exception
                        ' At least we tried...
                    End Try
            End Select

        Catch ex As Exception
            ' Apart from the reconciliation Return above, every response ends in exactly one
            ' Result event, failed parses included.
            ItuResult.Success = False
            Try
                WriteLog(LogTypeEnum.ITU, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, ex.Message & vbCrLf & vbCrLf & e.message)
            Catch
                ' At least we tried...
            End Try
        End Try

        RaiseEvent Result(Me, ItuResult)
    End Sub

    ''' <summary>
    ''' Builds the settlement receipt as plain text: terminal, local time in general format, batch
    ''' id and total, then per card a summary row and one row per transaction kind present for each
    ''' acquirer. Label is left-aligned in 20 characters, count right-aligned in 3, amount
    ''' right-aligned in 10 with group separators, so card X with 4 transactions for 1234.5 prints
    ''' "X" padded to 20, "  4" and "  1,234.50" in an en-US culture.
    ''' </summary>
    Private Function GetSettleText(terminalId As String, batchId As String, datetime As Date, amount As Decimal, cardTotals() As CardInfo, gratuityAmount As Decimal) As String
        Dim sb As New Text.StringBuilder
        sb.AppendLine("Terminal " & terminalId)
        sb.AppendLine()
        sb.AppendLine(datetime.ToString("G"))
        sb.AppendLine()
        sb.AppendLine("Oppgjør " & batchId)
        sb.AppendLine()
        ' The current culture's "n" format is used here, unlike the invariant format of the
        ' requests.
        sb.AppendLine("Totalt: " & amount.ToString("n"))

        If cardTotals IsNot Nothing AndAlso cardTotals.Length > 0 Then
            For Each card In cardTotals
                sb.AppendLine()
                sb.AppendLine($"{card.id,-20} {card.count,3} {card.amount,10:n}")
                sb.AppendLine("-----------------------------------")

                If card.acq IsNot Nothing Then
                    For Each acq In card.acq
                        If acq.debit IsNot Nothing Then
                            sb.AppendLine($"{"Debit",-20} {acq.debit.count,3} {acq.debit.amount,10:n}")
                        End If
                        If acq.debitreverse IsNot Nothing Then
                            sb.AppendLine($"{"Debit reverse",-20} {acq.debitreverse.count,3} {acq.debitreverse.amount,10:n}")
                        End If
                        If acq.cashback IsNot Nothing Then
                            sb.AppendLine($"{"Cashback",-20} {acq.cashback.count,3} {acq.cashback.amount,10:n}")
                        End If
                        If acq.credit IsNot Nothing Then
                            sb.AppendLine($"{"Credit",-20} {acq.credit.count,3} {acq.credit.amount,10:n}")
                        End If
                        If acq.creditreverse IsNot Nothing Then
                            sb.AppendLine($"{"Credit reverse",-14} {acq.creditreverse.count,2} {acq.creditreverse.amount,10:n}")
                        End If
                    Next
                End If
            Next
        End If

        ' The Decimal is converted to Boolean, so any non-zero gratuity, positive or negative,
        ' prints this line.
        If gratuityAmount Then
            sb.AppendLine()
            sb.AppendLine("(Herav ekstra " & gratuityAmount.ToString("n") & ")")
        End If

        Return sb.ToString
    End Function

End Class
