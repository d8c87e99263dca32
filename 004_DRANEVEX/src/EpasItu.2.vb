' Drives a payment terminal over a network link. It builds XML request objects, sends them through
' EpasNetwork and turns the messages that come back into Display, InputWanted and Result events
' for the caller. Connect sets up a default message header and opens the link; Login is sent only
' when EpasNetwork reports the connection as made or restored. Purchase, Reversal, Reconciliation
' and Refund each reset ItuResult and send one request, and on a successful send they move
' CurrentState to ServiceDialogue. MessageReceived then fills ItuResult from terminal Print
' requests and from the final response, and raises Result. ServiceID is incremented per request by
' GetRequest and echoed by the terminal, which is how a payment response is paired with the stored
' request.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public Class EpasItu
    Implements IItu

    ''' <summary>
    ''' Raised with text meant for the cashier: connection status changes from EpasNetwork, and
    ''' CashierDisplay lines sent by the terminal.
    ''' </summary>
    Public Event Display(ByVal sender As Object, ByVal e As ItuDisplayEventArgs) Implements IItu.Display
    Public Event Result(ByVal sender As Object, ByVal e As ItuResultEventArgs) Implements IItu.Result
    Public Event Print(ByVal sender As Object, ByVal e As ItuPrintEventArgs) Implements IItu.Print
    ''' <summary>
    ''' Raised synchronously while handling a terminal Display request that requires input. The
    ''' handler must put its answer into the args' Value before returning, because that value is
    ''' sent back to the terminal right afterwards.
    ''' </summary>
    Public Event InputWanted(ByVal sender As Object, ByVal e As InputWantedEventArgs) Implements IItu.InputWanted

    ''' <summary>
    ''' Dialogue phase of the terminal link. Login and Logout responses set Idle or NotLoggedIn. A
    ''' successful send of an operation sets ServiceDialogue, each final response returns to Idle,
    ''' and Disconnect sets Disconnected.
    ''' </summary>
    Private Enum State
        Disconnected = 0
        NotLoggedIn = 1
        Idle = 2
        ServiceDialogue = 3
        DeviceDialogue = 4
        ErrorDialogue = 5
    End Enum

    Public Property Host As String Implements IItu.Host
    Public Property PoiId As String Implements IItu.PoiId

    ''' <summary>
    ''' WithEvents is required so that the Handles clauses on EpasNetwork_ConnectionChanged and
    ''' MessageReceived attach to this instance's connection events.
    ''' </summary>
    Private WithEvents EpasNetwork As New EpasNetwork

    Private CurrentState As State
    ''' <summary>
    ''' GetRequest increments this before each use, so the first request carries ServiceID 2. The
    ''' terminal echoes it in its response, which lets a payment response be matched with
    ''' CurrentPaymentRequest.
    ''' </summary>
    Private ServiceId As Integer = 1
    ''' <summary>
    ''' Filled by Connect. GetRequest and GetResponse start every message header from it, so Connect
    ''' must have run before any request or reply is built.
    ''' </summary>
    Private DefaultHeader As Epas.MessageHeaderType
    ''' <summary>
    ''' Accumulates the outcome of the current operation across several incoming messages. Print
    ''' requests add receipts, AID, card name and the signature flag. The final response adds
    ''' success, amounts and references, and then Result is raised with this object.
    ''' </summary>
    Private ItuResult As New ItuResultEventArgs
    ''' <summary>
    ''' Last Purchase or Refund request that was sent successfully. When a payment response arrives
    ''' without a tip amount, Extra is derived from the amounts this request asked for.
    ''' </summary>
    Private CurrentPaymentRequest As Epas.SaleToPOIRequest

    ''' <summary>
    ''' Prepares the header template and opens the link. Login is not sent here; it follows from the
    ''' Connected state that EpasNetwork reports to EpasNetwork_ConnectionChanged.
    ''' </summary>
    Public Sub Connect() Implements IItu.Connect
        DefaultHeader = New Epas.MessageHeaderType
        DefaultHeader.ProtocolVersion = "1.0"
        DefaultHeader.MessageClass = "Service"
        DefaultHeader.MessageType = "Request"
        DefaultHeader.WorkstationID = String.Empty
        DefaultHeader.POIID = PoiId

        EpasNetwork.HostName = Host
        ' The port is fixed; only the host name is taken from the Host property.
        EpasNetwork.Port = 3000
        EpasNetwork.Connect()

    End Sub

    ''' <summary>
    ''' Logout is sent while the link is still open, and the link is closed afterwards. The Logout
    ''' send result is not looked at, so Disconnect carries on even when the terminal cannot be
    ''' reached.
    ''' </summary>
    Public Sub Disconnect() Implements IItu.Disconnect
        Logout()
        EpasNetwork.Disconnect()
        CurrentState = State.Disconnected
    End Sub

    ''' <summary>
    ''' Builds a Payment request of type Normal that carries amount and cashBackAmount, then sends
    ''' it. The outcome is delivered later through Result, when MessageReceived handles the Payment
    ''' response.
    ''' </summary>
    Public Sub Purchase(ByVal amount As Decimal, ByVal cashBackAmount As Decimal) Implements IItu.Purchase
        Dim request = GetRequest("Payment")

        Dim requestType = New Epas.PaymentRequestType()
        requestType.SaleData = New Epas.SaleDataType With {
            .SaleTransactionID = New Epas.TransactionIdentificationType With {
                .TimeStamp = Now,
                .TransactionID = 123
            }
        }
        requestType.PaymentTransaction = New Epas.PaymentTransactionType
        requestType.PaymentTransaction.AmountsReq = New Epas.AmountsReqType()
        ' Currency is the local ISO code from RegionalInfo, and the amounts are passed through
        ' unchanged in that currency.
        requestType.PaymentTransaction.AmountsReq.Currency = RegionalInfo.LocalCurrencyISO
        requestType.PaymentTransaction.AmountsReq.RequestedAmount = amount
        ' The Specified flags follow the XmlSerializer convention: unless a flag is True, its
        ' optional element is left out of the serialized XML.
        requestType.PaymentTransaction.AmountsReq.RequestedAmountSpecified = True
        requestType.PaymentTransaction.AmountsReq.CashBackAmount = cashBackAmount
        ' Cash-back is sent even when it is zero. The Payment response handler later subtracts it
        ' when it derives Extra.
        requestType.PaymentTransaction.AmountsReq.CashBackAmountSpecified = True
        requestType.PaymentData = New Epas.PaymentDataType With {
            .PaymentType = "Normal"
        }

        request.Item = requestType

        ' Reset before sending so that receipts and flags from an earlier operation cannot carry
        ' into this one. Print messages that arrive for this payment append to the new object.
        ItuResult = New ItuResultEventArgs
        Dim send = EpasNetwork.Send(request)
        ' On a failed send the caller gets a failed Result straight away, with a fixed message.
        ' CurrentState and CurrentPaymentRequest stay as they were.
        If Not send Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til bankterminalen"
            RaiseEvent Result(Me, result)
            Exit Sub
        End If
        ' ServiceDialogue marks an operation in progress until a response sets Idle again.
        CurrentState = State.ServiceDialogue
        ' Stored only after a successful send, so the Extra calculation compares against the
        ' request the terminal actually received.
        CurrentPaymentRequest = request

    End Sub

    ''' <summary>
    ''' Asks the terminal to reverse an earlier transaction, identified by the terminal's own
    ''' transaction ID, with reason CustCancel. The outcome arrives as a Reversal response in
    ''' MessageReceived.
    ''' </summary>
    Public Sub Reversal(ByVal transactionId As String, ByVal amount As Decimal) Implements IItu.Reversal
        Dim request = GetRequest("Reversal")

        Dim requestType = New Epas.ReversalRequestType()
        requestType.OriginalTransaction = New Epas.OriginalTransactionType With {
            .POITransactionID = New Epas.TransactionIdentificationType With {
                .TransactionID = transactionId,
                .TimeStamp = Now
            }
        }
        requestType.ReversalReason = "CustCancel"
        request.Item = requestType

        ' Same reset-then-send pattern as Purchase. CurrentPaymentRequest is left untouched here.
        ItuResult = New ItuResultEventArgs
        Dim send = EpasNetwork.Send(request)
        If Not send Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til bankterminalen"
            RaiseEvent Result(Me, result)
            Exit Sub
        End If
        CurrentState = State.ServiceDialogue
    End Sub

    ''' <summary>
    ''' Sends a GetTotals request. The answer is handled in the GetTotals branch of MessageReceived,
    ''' which builds per-card totals and a settlement text.
    ''' </summary>
    Public Sub Reconciliation() Implements IItu.Reconciliation
        Dim request = GetRequest("GetTotals")
        Dim requestType = New Epas.GetTotalsRequestType
        request.Item = requestType

        ' This reset matters here: the GetTotals handler adds each card's net total onto
        ' ItuResult.Amount, so the sum must start from a fresh object.
        ItuResult = New ItuResultEventArgs
        Dim send = EpasNetwork.Send(request)
        If Not send Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til bankterminalen"
            RaiseEvent Result(Me, result)
            Exit Sub
        End If
        CurrentState = State.ServiceDialogue
    End Sub

    ''' <summary>
    ''' Asks the terminal to abort the ongoing payment dialogue. The send result is not checked, and
    ''' neither CurrentState nor ItuResult is changed. The pending payment's own failed response,
    ''' with ErrorCondition Aborted, is what reaches the caller.
    ''' </summary>
    Public Sub Abort() Implements IItu.Abort
        Dim request = GetRequest("Abort")

        Dim requestType = New Epas.AbortRequestType
        requestType.MessageReference = New Epas.MessageReferenceType With {
            .MessageCategory = "Payment"
        }
        requestType.AbortReason = "Cashier clicked abort button"
        request.Item = requestType

        Dim send = EpasNetwork.Send(request)
    End Sub

    ''' <summary>
    ''' Same shape as Purchase, but with PaymentType Refund and no cash-back element. The request is
    ''' stored in CurrentPaymentRequest only after a successful send.
    ''' </summary>
    Public Sub Refund(ByVal amount As Decimal) Implements IItu.Refund
        Dim request = GetRequest("Payment")

        Dim requestType = New Epas.PaymentRequestType()
        requestType.SaleData = New Epas.SaleDataType With {
            .SaleTransactionID = New Epas.TransactionIdentificationType With {
                .TimeStamp = Now,
                .TransactionID = 123
            }
        }
        requestType.PaymentTransaction = New Epas.PaymentTransactionType
        requestType.PaymentTransaction.AmountsReq = New Epas.AmountsReqType()
        requestType.PaymentTransaction.AmountsReq.Currency = RegionalInfo.LocalCurrencyISO
        requestType.PaymentTransaction.AmountsReq.RequestedAmount = amount
        requestType.PaymentTransaction.AmountsReq.RequestedAmountSpecified = True
        requestType.PaymentData = New Epas.PaymentDataType With {
            .PaymentType = "Refund"
        }

        request.Item = requestType

        ItuResult = New ItuResultEventArgs
        Dim send = EpasNetwork.Send(request)
        If Not send Then
            Dim result = New ItuResultEventArgs
            result.Success = False
            result.ErrorMessage = "Kunne ikke sende kommando til banktermianalen"
            Exit Sub
        End If
        CurrentState = State.ServiceDialogue
        CurrentPaymentRequest = request
    End Sub

    Public Sub Deposit(ByVal amount As Decimal) Implements IItu.Deposit
    End Sub

    Public Sub BalanceInquiry() Implements IItu.BalanceInquiry
    End Sub

    Public Sub XReport() Implements IItu.XReport
    End Sub

    Public Sub ZReport() Implements IItu.ZReport
    End Sub

    Public Sub LastReceipt() Implements IItu.LastReceipt
    End Sub

    ' ####################################

    Private Function Login() As Boolean
        ' Builds the Login request with operator language, sale software identity and the host
        ' addresses for the terminal's transaction and configuration services. It is called from
        ' the connection-change handler. The returned Boolean only reports whether the send
        ' worked; whether the login succeeded is read later from the Login response, which sets
        ' CurrentState.
        Dim request = GetRequest("Login")

        Dim requestType As New Epas.LoginRequestType
        requestType.OperatorLanguage = "no"
        requestType.DateTime = Now
        requestType.SaleSoftware = New Epas.SaleSoftwareType With {
            .ManufacturerID = "ALTALIO AS",
            .ApplicationName = "Galderel",
            .SoftwareVersion = My.Application.Info.Version.ToString,
            .CertificationCode = String.Empty
        }
        requestType.ConfigData = New Epas.ConfigDataType With {
            .TxnHostAddress = "203.0.113.10:55102",
            .ConfigHostAddress = "203.0.113.10:55101",
            .ConfigFile = String.Empty
        }
        request.Item = requestType

        Dim send = EpasNetwork.Send(request)
        If Not send Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sends Logout; the Logout response later sets CurrentState to NotLoggedIn. The returned
    ''' Boolean only reports whether the send worked.
    ''' </summary>
    Private Function Logout() As Boolean
        Dim request = GetRequest("Logout")

        Dim requestType = New Epas.LogoutRequestType
        request.Item = requestType

        Dim send = EpasNetwork.Send(request)
        If Not send Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Creates a request whose header comes from DefaultHeader with the given category and a fresh
    ''' ServiceID. Example: the first call after Connect, GetRequest("Login"), yields
    ''' MessageCategory Login and ServiceID 2.
    ''' </summary>
    Private Function GetRequest(ByVal category As String) As Epas.SaleToPOIRequest
        ServiceId += 1
        Dim result = New Epas.SaleToPOIRequest With {
            .MessageHeader = DefaultHeader
        }
        result.MessageHeader.MessageCategory = category
        result.MessageHeader.ServiceID = ServiceId
        Return result
    End Function

    ''' <summary>
    ''' Builds a reply to a terminal-initiated request. MessageClass, ServiceID and DeviceID are
    ''' copied from the incoming header so the terminal can match the reply to its own request, and
    ''' MessageType is set to Response.
    ''' </summary>
    Private Function GetResponse(ByVal category As String, ByVal messageHeader As Epas.MessageHeaderType) As Epas.SaleToPOIResponse
        Dim result = New Epas.SaleToPOIResponse With {
            .MessageHeader = DefaultHeader
        }
        result.MessageHeader.MessageClass = messageHeader.MessageClass
        result.MessageHeader.MessageType = "Response"
        result.MessageHeader.MessageCategory = category
        result.MessageHeader.ServiceID = messageHeader.ServiceID
        result.MessageHeader.DeviceID = messageHeader.DeviceID

        Return result
    End Function

    ' ####################################

    Private Sub EpasNetwork_ConnectionChanged(sender As Object, e As EpasNetwork.ConnectionStateType) Handles EpasNetwork.ConnectionChanged
        ' For Connected and Reestablished, Login is sent before the status text is raised, so
        ' every new or restored link logs in again. Failed, Closed and Unknown only raise a status
        ' text for the cashier.
        Select Case e
            Case EpasNetwork.ConnectionStateType.Reestablished
                Login()
                Dim result = New ItuDisplayEventArgs With {
                        .text = "Kontakt med bankterminalen er gjenopprettet. Logger inn..."
                }
                RaiseEvent Display(Me, result)
            Case EpasNetwork.ConnectionStateType.Connected
                Login()
                Dim result = New ItuDisplayEventArgs With {
                        .text = "Bankterminalen er tilkoblet. Logger inn..."
                }
                RaiseEvent Display(Me, result)
            Case EpasNetwork.ConnectionStateType.Failed
                Dim result = New ItuDisplayEventArgs With {
                        .text = "Tilkoblingen til bankterminalen feilet. Venter på at den skal forsøke på nytt."
                }
                RaiseEvent Display(Me, result)
            Case EpasNetwork.ConnectionStateType.Closed
                Dim result = New ItuDisplayEventArgs With {
                        .text = "Tilkoblingen til bankterminalen er lukket."
                }
                RaiseEvent Display(Me, result)
            Case EpasNetwork.ConnectionStateType.Unknown
                Dim result = New ItuDisplayEventArgs With {
                        .text = "Tilkoblingen til bankterminalen er ukjent."
                }
                RaiseEvent Display(Me, result)
        End Select
    End Sub

    Private Sub MessageReceived(sender As Object, e As String) Handles EpasNetwork.MessageReceived
        ' Every raw incoming message is logged before parsing, so a message that later fails to
        ' deserialize is still recorded.
        Log.WriteLog(LogTypeEnum.ITU,
                     My.Computer.Name,
                     My.User.Name,
                     0,
                     0,
                     String.Empty,
                     0,
                     0,
                     e,
                     0,
                     0,
                     True,
                     Nothing)

        Try
            ' Terminal-initiated messages contain a SaleToPOIRequest element and are read as
            ' requests; any other text is treated as a SaleToPOIResponse. The check is a plain
            ' substring search on the raw XML text.
            If e.Contains("SaleToPOIRequest") Then
                ' A new serializer is created for each message. A deserialization error jumps to
                ' the Catch at the end and is only logged.
                Dim XmlRequest = New XmlSerializer(GetType(Epas.SaleToPOIRequest))

                Dim request As Epas.SaleToPOIRequest
                Using st = New StringReader(e)
                    request = CType(XmlRequest.Deserialize(st), Epas.SaleToPOIRequest)
                End Using

                Select Case request.MessageHeader.MessageType
                    Case "Request"
                        Select Case request.MessageHeader.MessageCategory
                            ' Display requests: only CashierDisplay outputs are shown. The text
                            ' lines of each such output are joined with newlines into one Display
                            ' event, so lines A and B appear as a two-line message.
                            Case "Display"
                                Dim DisplayRequest = CType(request.Item, Epas.DisplayRequestType)
                                For Each d In DisplayRequest.DisplayOutput
                                    If d.Device = "CashierDisplay" Then
                                        Dim result = New List(Of String)()
                                        For Each r In d.OutputContent.OutputText
                                            result.Add(r.Value)
                                        Next
                                        Dim args = New ItuDisplayEventArgs With {
                                            .text = Join(result.ToArray(), ControlChars.NewLine)
                                        }
                                        RaiseEvent Display(Me, args)
                                    Else
                                        ' Outputs meant for any other device are logged and not
                                        ' shown.
                                        Log.WriteLog(LogTypeEnum.ITU,
                                                     My.Computer.Name,
                                                     My.User.Name,
                                                     0,
                                                     0,
                                                     String.Empty,
                                                     0,
                                                     0,
                                                     "Ukjent EPAS DisplayOutput",
                                                     0,
                                                     0,
                                                     True,
                                                     Nothing)
                                    End If
                                Next
                                ' Input is requested only when the terminal marks it Required
                                ' "Yes". A missing Input element means the request is
                                ' display-only.
                                If DisplayRequest.Input IsNot Nothing AndAlso DisplayRequest.Input.Required = "Yes" Then
                                    Dim args = New InputWantedEventArgs
                                    Select Case DisplayRequest.Input.Type
                                        ' Text, decimal and digit inputs all map to Text, so a
                                        ' handler cannot tell them apart from ValueType.
                                        Case "TextString"
                                            args.ValueType = InputWantedValueType.Text
                                        Case "DecimalString"
                                            args.ValueType = InputWantedValueType.Text
                                        Case "DigitString"
                                            args.ValueType = InputWantedValueType.Text
                                        Case "Password"
                                            args.ValueType = InputWantedValueType.Password
                                        ' For option lists, Value carries the offered options
                                        ' joined by commas, so options X, Y and Z give "X,Y,Z".
                                        ' Whatever Value holds after the event is what gets sent
                                        ' back.
                                        Case "OptionList"
                                            args.ValueType = InputWantedValueType.Option
                                            args.Value = Join(DisplayRequest.Input.Option, ",")
                                        ' An unsupported input type is logged. The event is still
                                        ' raised with ValueType left at its default, and a reply
                                        ' is still sent.
                                        Case Else
                                            Log.WriteLog(LogTypeEnum.ITU,
                                                         My.Computer.Name,
                                                         My.User.Name,
                                                         0,
                                                         0,
                                                         String.Empty,
                                                         0,
                                                         0,
                                                         String.Format("Ikke støttet EPAS Inputtype: {0}", DisplayRequest.Input.Type),
                                                         0,
                                                         0,
                                                         True,
                                                         Nothing)
                                    End Select
                                    ' RaiseEvent runs the handlers synchronously, so args.Value
                                    ' must hold the cashier's answer by the time this call
                                    ' returns. It is sent straight back as TextInput.
                                    RaiseEvent InputWanted(Me, args)

                                    Dim response = GetResponse("Input", request.MessageHeader)
                                    ' The reply always reports Success, and it ties the answer to
                                    ' the terminal's prompt by passing PromptId as InputCommand.
                                    Dim responseType = New Epas.InputResponseType With {
                                        .InputResult = New Epas.InputResultType With {
                                            .Device = "CashierInput",
                                            .InfoQualify = "Input",
                                            .Response = New Epas.ResponseType With {
                                                .Result = "Success"
                                            },
                                            .Input = New Epas.InputType With {
                                                .InputCommand = DisplayRequest.PromptId,
                                                .TextInput = args.Value
                                            }
                                        }
                                    }
                                    response.Item = responseType

                                    Dim send = EpasNetwork.Send(response)
                                    ' A failed reply is only logged; nothing else is sent to the
                                    ' terminal.
                                    If Not send Then
                                        Log.WriteLog(LogTypeEnum.ITU,
                                                     My.Computer.Name,
                                                     My.User.Name,
                                                     0,
                                                     0,
                                                     String.Empty,
                                                     0,
                                                     0,
                                                     "Kunne ikke sende svar til terminalen når den spurte om data",
                                                     0,
                                                     0,
                                                     True,
                                                     Nothing)
                                    End If
                                End If
                            ' Print requests carry receipt text and card details. They do not end
                            ' the operation; they only add to ItuResult, which is raised later
                            ' with the final response.
                            Case "Print"
                                Dim PrintRequest = CType(request.Item, Epas.PrintRequestType)
                                If PrintRequest.ReceiptData IsNot Nothing Then
                                    ' An IdMethod of exactly "@" sets SignatureRequired. Any other
                                    ' value leaves the flag as it was.
                                    If PrintRequest.ReceiptData.AuthorisationData IsNot Nothing AndAlso PrintRequest.ReceiptData.AuthorisationData.IdMethod = "@" Then
                                        ItuResult.SignatureRequired = True
                                    End If

                                    If PrintRequest.ReceiptData.EmvData IsNot Nothing Then
                                        ItuResult.Aid = PrintRequest.ReceiptData.EmvData.ApplicationId
                                    End If

                                    If PrintRequest.ReceiptData.CardData IsNot Nothing Then
                                        ItuResult.CardName = PrintRequest.ReceiptData.CardData.Name
                                    End If
                                End If


                                Dim result = New List(Of String)()
                                ' Each level is checked for Nothing because a Print request may
                                ' carry receipt data without printable text. In that case the list
                                ' stays empty.
                                If PrintRequest.PrintOutput IsNot Nothing AndAlso PrintRequest.PrintOutput.OutputContent IsNot Nothing AndAlso PrintRequest.PrintOutput.OutputContent.OutputText IsNot Nothing Then
                                    For Each r In PrintRequest.PrintOutput.OutputContent.OutputText
                                        result.Add(r.Value)
                                    Next
                                End If

                                ' Text qualified as CashierReceipt goes to CustomerReceipt, and
                                ' all other print text goes to MerchantReceipt. Lines are joined
                                ' with a blank line between them. A later print of the same kind
                                ' is appended after another blank line, so lines A and B give "A",
                                ' a blank line, then "B".
                                If PrintRequest.PrintOutput IsNot Nothing AndAlso PrintRequest.PrintOutput.DocumentQualifier = "CashierReceipt" Then
                                    If String.IsNullOrWhiteSpace(ItuResult.CustomerReceipt) Then
                                        ItuResult.CustomerReceipt = Join(result.ToArray(), ControlChars.NewLine & ControlChars.NewLine)

                                    Else
                                        ItuResult.CustomerReceipt += ControlChars.NewLine & ControlChars.NewLine & Join(result.ToArray(), ControlChars.NewLine & ControlChars.NewLine)
                                    End If
                                Else
                                    If String.IsNullOrWhiteSpace(ItuResult.MerchantReceipt) Then
                                        ItuResult.MerchantReceipt = Join(result.ToArray(), ControlChars.NewLine & ControlChars.NewLine)
                                    Else
                                        ItuResult.MerchantReceipt += ControlChars.NewLine & ControlChars.NewLine & Join(result.ToArray(), ControlChars.NewLine & ControlChars.NewLine)
                                    End If
                                End If
                            Case Else
                                Log.WriteLog(LogTypeEnum.ITU,
                                     My.Computer.Name,
                                     My.User.Name,
                                     0,
                                     0,
                                     String.Empty,
                                     0,
                                     0,
                                     "Ukjent EPAS MessageCategory",
                                     0,
                                     0,
                                     True,
                                     Nothing)
                        End Select
                    Case "Notification"
                        Select Case request.MessageHeader.MessageCategory
                            Case "Event"
                                Dim NotificationRequest = CType(request.Item, Epas.EventNotificationType)
                                Select Case NotificationRequest.EventToNotify
                                    Case "Reject"
                                    Case Else
                                End Select
                        End Select
                    ' Message types other than Request and Notification are logged and otherwise
                    ' ignored.
                    Case Else
                        Log.WriteLog(LogTypeEnum.ITU,
                                     My.Computer.Name,
                                     My.User.Name,
                                     0,
                                     0,
                                     String.Empty,
                                     0,
                                     0,
                                     "Ukjent EPAS MessageType",
                                     0,
                                     0,
                                     True,
                                     Nothing)
                End Select
            Else
                Dim XmlResponse = New XmlSerializer(GetType(Epas.SaleToPOIResponse))

                Dim response As Epas.SaleToPOIResponse
                Using st = New StringReader(e)
                    response = CType(XmlResponse.Deserialize(st), Epas.SaleToPOIResponse)
                End Using

                Select Case response.MessageHeader.MessageType
                    Case "Response"
                        Select Case response.MessageHeader.MessageCategory
                            ' The Login result decides whether the link is usable: Success gives
                            ' Idle, and any other result gives NotLoggedIn.
                            Case "Login"
                                Dim ResponseType = CType(response.Item, Epas.LoginResponseType)
                                If ResponseType.Response.Result = "Success" Then
                                    CurrentState = State.Idle
                                Else
                                    CurrentState = State.NotLoggedIn
                                End If
                            Case "Logout"
                                CurrentState = State.NotLoggedIn
                            ' Admin responses only return the state to Idle.
                            Case "Admin"
                                CurrentState = State.Idle
                            ' Payment responses end both Purchase and Refund. ItuResult already
                            ' holds the receipt data from Print requests; here it is completed and
                            ' then raised.
                            Case "Payment"
                                Dim ResponseType = CType(response.Item, Epas.PaymentResponseType)
                                If ResponseType.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    If ResponseType.POIData IsNot Nothing AndAlso ResponseType.POIData.POITransactionID IsNot Nothing Then
                                        ' The terminal's transaction ID is kept as
                                        ' InternalReference. Reversal takes this kind of ID to say
                                        ' which transaction to reverse.
                                        ItuResult.InternalReference = ResponseType.POIData.POITransactionID.TransactionID
                                    End If
                                    ' If PaymentResult or AmountsResp is absent, this line throws.
                                    ' The Catch logs the error and no Result is raised for the
                                    ' payment.
                                    ItuResult.Amount = ResponseType.PaymentResult.AmountsResp.AuthorizedAmount

                                    ' Extra is the tip. It is taken from TipAmount when the
                                    ' terminal sends one. Otherwise it is derived when this
                                    ' response's ServiceID matches the stored request: requested
                                    ' 500, cash-back 0 and authorized 550 give Extra 50. With no
                                    ' match, Extra is left unchanged.
                                    If ResponseType.PaymentResult.AmountsResp.TipAmountSpecified = True Then
                                        ItuResult.Extra = ResponseType.PaymentResult.AmountsResp.TipAmount
                                    ElseIf CurrentPaymentRequest.MessageHeader.ServiceID = response.MessageHeader.ServiceID Then
                                        Dim payrequest = CType(CurrentPaymentRequest.Item, Epas.PaymentRequestType)
                                        ItuResult.Extra = ItuResult.Amount - payrequest.PaymentTransaction.AmountsReq.RequestedAmount - payrequest.PaymentTransaction.AmountsReq.CashBackAmount
                                    End If

                                    ' Fees are copied only when flagged as present, following the
                                    ' Specified convention.
                                    If ResponseType.PaymentResult.AmountsResp.TotalFeesAmountSpecified = True Then
                                        ItuResult.SurCharge = ResponseType.PaymentResult.AmountsResp.TotalFeesAmount
                                    End If

                                    ' A non-blank card brand in the response replaces any card
                                    ' name already taken from receipt card data.
                                    If ResponseType.PaymentResult IsNot Nothing _
                                            AndAlso ResponseType.PaymentResult.PaymentInstrumentData IsNot Nothing _
                                            AndAlso ResponseType.PaymentResult.PaymentInstrumentData.CardData IsNot Nothing _
                                            AndAlso Not String.IsNullOrWhiteSpace(ResponseType.PaymentResult.PaymentInstrumentData.CardData.PaymentBrand) Then
                                        ItuResult.CardName = ResponseType.PaymentResult.PaymentInstrumentData.CardData.PaymentBrand
                                    End If

                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ' A payment aborted by the cashier is reported as a failure
                                    ' with no error message. Any other failure carries the
                                    ' terminal's additional response text.
                                    If ResponseType.Response.ErrorCondition <> "Aborted" Then
                                        ItuResult.ErrorMessage = ResponseType.Response.AdditionalResponse
                                    End If
                                    CurrentState = State.Idle
                                End If
                                ' Result is raised for success and failure alike, with the same
                                ' accumulated ItuResult object.
                                RaiseEvent Result(Me, ItuResult)
                            ' Reversal responses follow the same pattern. Success keeps the
                            ' terminal transaction ID, failure keeps the additional response text,
                            ' and both return to Idle.
                            Case "Reversal"
                                Dim ResponseType = CType(response.Item, Epas.ReversalResponseType)
                                If ResponseType.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    If ResponseType.POIData IsNot Nothing AndAlso ResponseType.POIData.POITransactionID IsNot Nothing Then
                                        ItuResult.InternalReference = ResponseType.POIData.POITransactionID.TransactionID
                                    End If
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = ResponseType.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)
                            Case "Reconciliation"
                                Dim ResponseType = CType(response.Item, Epas.ReconciliationResponseType)
                                If ResponseType.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = ResponseType.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)
                            ' GetTotals answers Reconciliation. For each card brand the payment
                            ' totals are netted by transaction type, and these sums build both
                            ' CardTotals and the overall Amount.
                            Case "GetTotals"
                                Dim ResponseType = CType(response.Item, Epas.GetTotalsResponseType)
                                If ResponseType.Response.Result = "Success" Then
                                    ItuResult.Success = True

                                    If ResponseType.TransactionTotals IsNot Nothing Then
                                        ItuResult.CardTotals = New List(Of ItuCardTotal)
                                        For Each cardTotal In ResponseType.TransactionTotals
                                            Dim itucardTotal = New ItuCardTotal With {
                                                .CardName = cardTotal.CardBrand
                                            }
                                            ' Debit, ReverseCredit and CashAdvance add to the
                                            ' total, Credit and ReverseDebit subtract, and other
                                            ' types are skipped. Example: Debit 1000 and Credit
                                            ' 200 for one brand give a TotalAmount of 800.
                                            For Each paymentTotal In cardTotal.PaymentTotals
                                                Select Case paymentTotal.TransactionType
                                                    Case "Debit", "ReverseCredit"
                                                        itucardTotal.TotalAmount += paymentTotal.TransactionAmount
                                                    Case "Credit", "ReverseDebit"
                                                        itucardTotal.TotalAmount -= paymentTotal.TransactionAmount
                                                    Case "CashAdvance"
                                                        itucardTotal.TotalAmount += paymentTotal.TransactionAmount
                                                    Case Else
                                                End Select
                                            Next
                                            ItuResult.CardTotals.Add(itucardTotal)
                                            ' Amount grows by each brand's net total, starting
                                            ' from the fresh ItuResult made in Reconciliation.
                                            ' Brands netting 800 and 300 give 1100.
                                            ItuResult.Amount += itucardTotal.TotalAmount
                                        Next
                                    End If

                                    ' The settlement text replaces whatever CustomerReceipt held
                                    ' from earlier Print messages. A missing gratuity element
                                    ' counts as 0, which leaves the gratuity line out.
                                    ItuResult.CustomerReceipt = GetSettleText(response.MessageHeader.POIID,
                                                                              ResponseType.BatchID,
                                                                              Now,
                                                                              ItuResult.Amount,
                                                                              ResponseType.TransactionTotals,
                                                                              If(ResponseType.GratuityAmount Is Nothing, 0, ResponseType.GratuityAmount.Gratuity))
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = ResponseType.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)
                            ' BalanceInquiry responses only report success or the error text, then
                            ' return to Idle.
                            Case "BalanceInquiry"
                                Dim ResponseType = CType(response.Item, Epas.BalanceInquiryResponseType)
                                If ResponseType.Response.Result = "Success" Then
                                    ItuResult.Success = True
                                    CurrentState = State.Idle
                                Else
                                    ItuResult.Success = False
                                    ItuResult.ErrorMessage = ResponseType.Response.AdditionalResponse
                                    CurrentState = State.Idle
                                End If
                                RaiseEvent Result(Me, ItuResult)
                            Case Else
                                Log.WriteLog(LogTypeEnum.ITU,
                                     My.Computer.Name,
                                     My.User.Name,
                                     0,
                                     0,
                                     String.Empty,
                                     0,
                                     0,
                                     "Ukjent EPAS MessageCategory",
                                     0,
                                     0,
                                     True,
                                     Nothing)
                        End Select

                    Case Else
                        Log.WriteLog(LogTypeEnum.ITU,
                                     My.Computer.Name,
                                     My.User.Name,
                                     0,
                                     0,
                                     String.Empty,
                                     0,
                                     0,
                                     "Ukjent EPAS MessageType",
                                     0,
                                     0,
                                     True,
                                     Nothing)
                End Select

            End If
        Catch ex As Exception
            ' Any exception while parsing or handling a message is logged with its full text,
            ' including a cast of Item to the wrong response type. The caller receives no event
            ' for that message.
            Log.WriteLog(LogTypeEnum.ITU,
                         My.Computer.Name,
                         My.User.Name,
                         0,
                         0,
                         String.Empty,
                         0,
                         0,
                         "ERROR in MessageReceived: " & ex.ToString(),
                         0,
                         0,
                         True,
                         Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Formats a plain-text settlement report. It contains the terminal ID, the time in the general
    ''' date/time format, the batch, the total, one block per card brand and, when non-zero, the
    ''' gratuity share. Number and date formats follow the current culture.
    ''' </summary>
    Private Function GetSettleText(ByVal terminalId As String, ByVal batchId As String, ByVal datetime As Date, ByVal amount As Decimal, ByVal cardTotals As Epas.TransactionTotalsType(), ByVal gratuityAmount As Decimal) As String
        Dim sb = New StringBuilder
        sb.AppendLine("Terminal " & terminalId)
        sb.AppendLine()
        sb.AppendLine(datetime.ToString("G"))
        sb.AppendLine()
        sb.AppendLine("Oppgjør " & batchId)
        sb.AppendLine()
        sb.AppendLine("Totalt: " & amount.ToString("n"))

        If cardTotals IsNot Nothing AndAlso cardTotals.Length > 0 Then
            For Each ct In cardTotals
                sb.AppendLine()
                sb.AppendLine("* " & ct.CardBrand)
                If ct.PaymentTotals IsNot Nothing Then
                    For Each pt In ct.PaymentTotals
                        ' Columns are the transaction type left-aligned in 13 characters, the
                        ' count right-aligned in 2, and the amount right-aligned in 10 with group
                        ' separators and two decimals. Example: Debit, 3, 1234.5 gives "Debit"
                        ' padded to 13, a space, " 3", a space, then "  1,234.50" under an en-US
                        ' culture.
                        sb.AppendLine(String.Format("{0,-13} {1,2} {2,10:n}", pt.TransactionType, pt.TransactionCount, pt.TransactionAmount))
                    Next
                End If
            Next
        End If

        ' A zero gratuity leaves this part out entirely, blank line included.
        If gratuityAmount <> 0 Then
            sb.AppendLine()
            sb.AppendLine("(Herav ekstra " & gratuityAmount.ToString("n") & ")")
        End If

        Return sb.ToString
    End Function

End Class
