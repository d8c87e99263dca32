' Connects orders to a card terminal gateway object held in the SteriaPay field. OnSteriaGet looks
' up one open order from the terminal's operator, store and reference fields, then sends its
' receipt and outstanding amount. OnSteriaResult applies the terminal's transaction outcome to
' that order by adding or removing a cash payment, saves it, and replies with sendStatus. Both
' handlers compute the remaining balance the same way: order amount minus each payment's Amount
' less its Tip. EndListen closes and releases the gateway; after it, SteriaPay is Nothing and a
' second call does nothing.
Imports DRANEVEX
Imports PELLANOR
Public Class PaypointConnect
    ''' <summary>
    ''' Gateway instance read by both handlers and released by EndListen; the shown code only clears
    ''' it and never assigns it.
    ''' </summary>
    Private SteriaPay As MineNix.GateClass

    ''' <summary>
    ''' Handles a finished terminal transaction. Every branch tries to answer the terminal through
    ''' sendStatus, and a nonzero reply code is written to the event log. Order lookups and saves
    ''' run only when the result byte is below &amp;H30.
    ''' </summary>
    Private Sub OnSteriaResult()
        EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Incoming Result")
        Dim refId As Integer
        ' paymentRef carries the order ID as text. If it does not parse, TryParse leaves refId at
        ' 0, so the reply at the end reports 0 as the reference.
        If Integer.TryParse(SteriaPay.paymentRef, refId) Then
            Dim status As Byte = SteriaPay.result
            Dim partPayment As Byte = SteriaPay.partPayment
            Dim receiptId As String = SteriaPay.hostReferenceNumber
            Dim paymentRef As String = SteriaPay.paymentRef
            Dim transactionType As Byte = SteriaPay.transactionType
            ' Results of &H30 or above skip every order change and get only the &H30 reply near
            ' the end of the method.
            If SteriaPay.result < &H30 Then
                Dim order As New Order(refId)
                ' ID 0 after construction is taken as no matching order, so the handler replies
                ' and stops before touching payments.
                If order.ID = 0 Then
                    Dim sendResult = SteriaPay.sendStatus(&H32, "Fant ikke ordren;Ordrenr. " & refId)
                    If sendResult <> 0 Then
                        EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H32 order not found (" & sendResult & ")...")
                    End If
                    Return
                Else
                    Select Case order.OrderType
                        ' Orders already marked Cash are refused so a second payment cannot be
                        ' recorded against them.
                        Case OrderType.Cash
                            Dim sendResult = SteriaPay.sendStatus(&H32, "Ordren er avsl.;Ordrenr. " & refId)
                            If sendResult <> 0 Then
                                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H32 allerede gjort opp (" & sendResult & ")...")
                            End If
                            Return
                        Case Else
                    End Select
                End If
                Select Case SteriaPay.transactionType
                    Case &H30, &H31 'Pay, Refund
                        ' Terminal amounts are in hundredths. For example, net 12000, cashback 0
                        ' and extra 500 give (12500)/100 = 125.00.
                        Dim amount As Decimal = (SteriaPay.netAmount + SteriaPay.cashbackAmount + SteriaPay.extraAmount) / 100
                        ' A &H23 result records the payment through the three-argument constructor
                        ' with -1 as its first value. Every other result records issuer, reference
                        ' and the extra amount, in hundredths, as the tip.
                        If SteriaPay.result = &H23 Then
                            order.CashPayments.Add(New CashPayment(-1, amount, order))
                        Else
                            order.CashPayments.Add(New CashPayment(SteriaPay.issuer, order, amount, SteriaPay.paymentRef, 0, SteriaPay.extraAmount / 100))
                        End If
                        ' The balance counts each payment without its tip. Order 120.00 with a
                        ' payment of 125.00 and a tip of 5.00 gives 120 - (125 - 5) = 0, so the
                        ' order is closed.
                        Dim toPay As Decimal = order.Amount
                        For Each payment As CashPayment In order.CashPayments
                            toPay -= payment.Amount - payment.Tip
                        Next
                        ' Zero or an overpayment closes the order. It is stamped with today's
                        ' invoice and due dates, and its group is set from the SelvifenGroupId
                        ' setting.
                        If toPay <= 0 Then
                            order.SetOrderType(1)
                            order.InvoiceDate = Now
                            order.DueDate = Now
                            order.SelviFenGroup.ID = My.Settings.SelvifenGroupId
                        End If
                        ' Saving runs only when IsValid passes; otherwise order.Error is sent
                        ' back. A save exception's message is sent with &H31, so the terminal
                        ' always gets a status.
                        If order.IsValid Then
                            Try
                                order.Save()

                                Dim sendResult = SteriaPay.sendStatus(&H30, String.Empty)
                                If sendResult <> 0 Then
                                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus after order save (" & sendResult & ")...")
                                End If
                            Catch ex As Exception
                                Dim sendResult = SteriaPay.sendStatus(&H31, ex.Message)
                                If sendResult <> 0 Then
                                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on order save (" & sendResult & ")...")
                                End If
                            End Try
                        Else
                            Dim sendResult = SteriaPay.sendStatus(&H31, order.Error)
                            If sendResult <> 0 Then
                                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus order not valid (" & sendResult & ")...")
                                Return
                            End If
                        End If

                    Case &H34 'Void
                        ' A void is refused without a host reference, but the match below uses
                        ' paymentRef.
                        If String.IsNullOrWhiteSpace(SteriaPay.hostReferenceNumber) Then
                            Dim sendResult = SteriaPay.sendStatus(&H31, "ERROR;No Reference")
                            If sendResult <> 0 Then
                                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus ERROR;No Reference (" & sendResult & ")...")
                            End If
                        Else
                            Dim payment As CashPayment = Nothing
                            For Each cp As CashPayment In order.CashPayments
                                ' Only payments with CashPaymentType above 0 can be voided. The
                                ' first one whose StringRef equals paymentRef wins, so duplicates
                                ' after it stay.
                                If cp.CashPaymentType > 0 AndAlso cp.StringRef = SteriaPay.paymentRef Then
                                    payment = cp
                                    Exit For
                                End If
                            Next
                            If payment Is Nothing Then
                                Dim sendResult = SteriaPay.sendStatus(&H31, "ERROR;Ref. not found")
                                If sendResult <> 0 Then
                                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus ERROR;Ref. not found (" & sendResult & ")...")
                                    Return
                                End If
                            Else
                                ' Removing the payment only changes the in-memory collection; the
                                ' Save below persists it, and the order type is not recalculated
                                ' here.
                                order.CashPayments.Remove(payment)
                                If order.IsValid Then
                                    Try
                                        order.Save()

                                        Dim sendResult = SteriaPay.sendStatus(&H30, String.Empty)
                                        If sendResult <> 0 Then
                                            EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus after order save (" & sendResult & ")...")
                                        End If
                                    Catch ex As Exception
                                        Dim sendResult = SteriaPay.sendStatus(&H31, ex.Message)
                                        If sendResult <> 0 Then
                                            EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on order save (" & sendResult & ")...")
                                        End If
                                    End Try
                                Else
                                    Dim sendResult = SteriaPay.sendStatus(&H31, order.Error)
                                    If sendResult <> 0 Then
                                        EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus order not valid (" & sendResult & ")...")
                                        Return
                                    End If
                                End If

                            End If

                        End If

                    ' These transaction types are answered with &H31 and leave the order
                    ' unchanged.
                    Case &H32, &H33, &H35, &H36 'Preauth, Postauth, VoidPreauth, VoidRefund
                        Dim sendResult = SteriaPay.sendStatus(&H31, "Not implemented")
                        If sendResult <> 0 Then
                            EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus Not implemented (" & sendResult & ")...")
                            Return
                        End If

                End Select
            Else
                Dim sendResult = SteriaPay.sendStatus(&H30, String.Empty)
                If sendResult <> 0 Then
                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H30 for result>=&H30 (" & sendResult & ")...")
                End If
                Return
            End If
        Else
            Dim sendResult = SteriaPay.sendStatus(&H32, "Ugyldig paym.ref;" & refId)
            If sendResult <> 0 Then
                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H32 ugyldig ref (" & sendResult & ")...")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Answers a terminal request for an order to pay. Every clause is ANDed into one filter
    ''' string. For example, operator "7", trunk "3" and reference "AB" give "Ordertype=0 and
    ''' EmployeeId=7 and isnull(SelviFenGroupId,0)=3 and Reference like 'AB%'".
    ''' </summary>
    Private Sub OnSteriaGet()
        EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Incoming Get")
        Try
            Dim cond As New List(Of String)
            cond.Add("Ordertype=0")

            Dim employeeId As Integer
            ' Blank or non-numeric operator and trunk numbers add no clause, which widens the
            ' search instead of failing.
            If Not String.IsNullOrWhiteSpace(SteriaPay.operatorId) AndAlso Integer.TryParse(SteriaPay.operatorId, employeeId) Then
                cond.Add("EmployeeId=" & employeeId)
            End If
            Dim storeId As Integer
            If Not String.IsNullOrWhiteSpace(SteriaPay.trunkNumber) AndAlso Integer.TryParse(SteriaPay.trunkNumber, storeId) Then
                cond.Add("isnull(SelviFenGroupId,0)=" & storeId)
            End If
            If Not String.IsNullOrWhiteSpace(SteriaPay.enteredReference) Then
                ' Quotes are doubled so the entered text stays inside the SQL literal, and the
                ' trailing % makes it a prefix match.
                cond.Add("Reference like '" & SteriaPay.enteredReference.Replace("'", "''") & "%'")
            End If
            Dim orders As SmartList(Of Order)
            Try
                orders = New SmartList(Of Order)(Join(cond.ToArray, " and "))
            Catch ex As Exception
                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error getting orders (" & ex.Message & ")...")
                ' Failure replies use a twelve-zero ID and zero amounts, with a message whose two
                ' parts are split by a semicolon.
                Dim sendResult = SteriaPay.sendPayment(0.ToString("000000000000"), 0, 0, 0, &H32, "Feil! Sjekk;oppsett i Galderel")
                If sendResult <> 0 Then
                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & sendResult & " ved sending av &H32 failure)...")
                End If
                Return
            End Try
            ' Exactly one order must match. None or several gets a &H32 reply asking for a
            ' different or more precise reference.
            If orders.Count = 0 Then
                Dim sendResult = SteriaPay.sendPayment(0.ToString("000000000000"), 0, 0, 0, &H32, "Fant ingen ordre;på denne ref.")
                If sendResult <> 0 Then
                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & sendResult & " ved sending av &H32 failure)...")
                End If

            ElseIf orders.Count = 1 Then
                Dim toPay As Decimal = orders(0).Amount
                For Each payment As CashPayment In orders(0).CashPayments
                    toPay -= payment.Amount - payment.Tip
                Next
                ' Fully paid orders are refused. Otherwise the receipt text goes out through
                ' setData before sendPayment.
                If toPay > 0 Then
                    Dim sendResult = SteriaPay.setData(GetReceipt(orders(0)), &H31)
                    ' The ID is zero-padded to twelve digits (42 becomes "000000000042") and the
                    ' balance is converted back to hundredths (99.50 becomes 9950). Only the
                    ' sendPayment result is checked.
                    sendResult = SteriaPay.sendPayment(orders(0).ID.ToString("000000000000"), toPay * 100, 0, 0, &H31, orders(0).Reference)
                    If sendResult <> 0 Then
                        EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & sendResult & " på ordre " & orders(0).ID & ")...")
                    End If
                Else
                    Dim sendResult = SteriaPay.sendPayment(String.Empty, 0, 0, 0, &H32, "Allerede betalt.;Sjekk i kasse...")
                    If sendResult <> 0 Then
                        EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & sendResult & " på allerede betalt...")
                    End If
                End If
            Else
                Dim sendResult = SteriaPay.sendPayment(String.Empty, 0, 0, 0, &H32, "Fant flere ref.;Angi mer nøyak.")
                If sendResult <> 0 Then
                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & sendResult & " for å sende feil med ordreliste")
                End If
            End If

        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (" & ex.Message & ")...")
        End Try
    End Sub

    ''' <summary>
    ''' The gateway is released and cleared even when spgClose throws. A return value of 0 is logged
    ''' as stopped; anything else is logged with the code.
    ''' </summary>
    Public Sub EndListen()
        If SteriaPay IsNot Nothing Then
            Try
                Dim retValue As Integer = SteriaPay.spgClose
                If retValue = 0 Then
                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Stopped....")
                Else
                    EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error " & retValue & " stopping...")
                End If
            Catch ex As Exception
                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Could not call command spgClose..")
            End Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(SteriaPay)
            SteriaPay = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Builds the terminal receipt as lines joined by line feeds. The sections are: company header,
    ''' receipt text, date and order data, order lines, total, VAT breakdown, payments, tip, balance
    ''' and the order's own text.
    ''' </summary>
    Private Function GetReceipt(ByVal order As Order) As String
        Dim sb As New List(Of String)
        Dim setup As New Setup
        Dim printSetup As New SetupPrinting

        sb.Add(setup.Name)
        If Not String.IsNullOrEmpty(setup.Name2) Then
            sb.Add(setup.Name2)
        End If
        sb.Add(setup.CompanyNo)
        sb.Add("")
        ' Type 1 is the paid state set in OnSteriaResult. Orders found by OnSteriaGet are open, so
        ' they get TempCashReceiptText.
        If order.OrderType = 1 Then
            sb.Add(printSetup.ReceiptText)
        Else
            sb.Add(printSetup.TempCashReceiptText)
        End If
        sb.Add("")
        sb.Add(Now.ToShortDateString & " " & Now.ToShortTimeString)
        sb.Add("Ordrenr: " & order.ID.ToString)
        sb.Add("Vår ref: " & order.Employee.Name)
        sb.Add("")

        For Each line As OrderLine In order.OrderLines
            ' Fixed columns: count padded to 2, description padded and cut to exactly 11
            ' characters, and amount right-aligned to 8.
            sb.Add(line.Count.ToString("0").PadLeft(2) & " " & line.Description.PadRight(11).Substring(0, 11) & "  " & line.Amount.ToString("# ##0.00").PadLeft(8))
        Next
        sb.Add(("Total " & order.Amount.ToString("# ##0.00")).PadLeft(24))
        sb.Add("")
        For Each vat In order.VatSpecification
            ' Normal VAT entries print rate, base and VAT amount; every other type prints only its
            ' amount as not deductible.
            If vat.VatType = VatTypeEnum.Normal Then
                sb.Add(" Herav " & vat.Percentage.ToString("0.#") & "% mva")
                sb.Add("( gr.lag " & vat.Amount.ToString("n") & ") " & vat.Vat.ToString("n"))
            Else
                sb.Add(" Ikke fradr.ber. (" & vat.Amount.ToString("n") & ")")
            End If
        Next
        sb.Add("")

        Dim total As Decimal = order.Amount
        Dim tip As Decimal = 0

        ' The same tip-excluding balance as the handlers is computed while each payment is
        ' printed, and tips are summed separately.
        For Each payment In order.CashPayments
            sb.Add("  " & payment.Name.PadLeft(14).Substring(0, 14) & "  " & payment.Amount.ToString("# ##0.00").PadRight(6))
            total -= payment.Amount - payment.Tip
            tip += payment.Tip
        Next
        If tip > 0 Then
            sb.Add("")
            sb.Add("  Tips          " + tip.ToString("# ##0.00").PadRight(8))
        End If
        ' A positive balance prints the amount still due, a negative one prints the change, and
        ' zero prints neither.
        If total > 0 Then
            sb.Add("")
            sb.Add("      Å betale " + total.ToString("# ##0.00"))
        ElseIf total < 0 Then
            sb.Add("")
            sb.Add("      Tilbake " + (-total).ToString("# ##0.00"))
        End If
        If Not String.IsNullOrWhiteSpace(order.RecieptText) Then
            sb.Add("")
            ' CChar keeps only the first character of vbCrLf, so the order text is split on
            ' carriage returns.
            For Each line In order.RecieptText.Split(CChar(vbCrLf))
                sb.Add(line)
            Next
        End If
        Return Join(sb.ToArray, vbLf)
    End Function
End Class
