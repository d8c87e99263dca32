''' <summary>
''' Connects a card payment terminal, reached through the COM object in SteriaPay, to the order
''' store. OnSteriaGet answers a lookup by finding exactly one open order and sending its amount due
''' together with a receipt text built by GetReceipt. OnSteriaResult books the terminal's payment or
''' void back onto that order. When payments cover the order, it becomes a sale, its settle group is
''' chosen from My.Settings.MachineId, and it stays a sale only if a signature log entry can be
''' made. Nonzero return codes from the gateway calls are at most written to the event log.
''' EndListen closes the gateway and releases the COM object.
''' </summary>
Public Class PaypointConnect
	''' <summary>
	''' COM gateway used by both handlers and closed by EndListen; once EndListen sets it to
	''' Nothing, a repeat EndListen call does nothing.
	''' </summary>
	Private SteriaPay As MineNix.GateClass
	Private Sub OnSteriaResult()
		EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Incoming Result")

		' Holds the order ID read from paymentRef; when TryParse fails it stays 0.
		Dim PayRef As Integer
		' paymentRef must be a whole number; a zero-padded reference such as 000000000042 parses
		' to 42.
		If Integer.TryParse(SteriaPay.paymentRef, PayRef) Then
			' Only results below &H30 touch an order; any other result is acknowledged with &H30
			' in the Else branch at the bottom.
			If SteriaPay.result < &H30 Then
				Dim Order As New DRANEVEX.Order(PayRef)
				' Loading by ID gives ID 0 when no such order exists, so the terminal gets &H32
				' and the order number; a Sale order is refused the same way because it is already
				' settled.
				If Order.ID = 0 Then
					' '' Ordren finnes ikke
					Dim cmdResult As Integer = SteriaPay.sendStatus(&H32, "Fant ikke ordren" & ";" & "Ordrenr. " & PayRef)
					If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H32 order not found (" & cmdResult & ")...") : Exit Sub
				ElseIf Order.OrderType = DRANEVEX.OrderType.Sale Then
					'' Ordren er avsluttet og kopi vil ikke være tilgjengelig por utskrift.
					'' Kan senere sendes fra sentralt skjema
					Dim cmdResult As Integer = SteriaPay.sendStatus(&H32, "Ordren er avsl." & ";" & "Ordrenr. " & PayRef)
					If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H32 allerede gjort opp (" & cmdResult & ")...") : Exit Sub
				Else
					' Transaction types not listed in this Select get no reply at all.
					Select Case SteriaPay.transactionType
						Case &H30, &H31
							' Terminal amounts are in hundredths; net, cashback and extra are
							' summed, e.g. 49950 + 0 + 500 gives 504.50.
							Dim AmountPaid As Decimal = (SteriaPay.netAmount + SteriaPay.cashbackAmount + SteriaPay.extraAmount) / 100

							'' Ordren finnes. Vi burde lagre dette
							If SteriaPay.result = &H23 Then
								'' Ordren er bare delvis gjort opp.
								Order.CashPayments.Add(New DRANEVEX.CashPayment(-1, AmountPaid, Order))
							Else
								' A complete payment records the issuer as the payment type and
								' keeps paymentRef as its string reference, which is the key the
								' &H34 branch later matches on; extraAmount is converted from
								' hundredths.
								Order.CashPayments.Add(New DRANEVEX.CashPayment(CInt(SteriaPay.issuer), Order, AmountPaid, If(SteriaPay.paymentRef, String.Empty), 0, SteriaPay.extraAmount / 100, Nothing))
							End If

							'' Sjekk gjenstående beløp etter onethime oppdatering
							Dim AmountRest_ As Decimal = Order.Amount
							' Each payment counts as its amount minus its tip, so tips do not
							' reduce the debt: for an order of 500 and one payment of 520 with a
							' 20 tip, the rest is 0 and the order settles.
							For Each CPayment In Order.CashPayments
								AmountRest_ -= (CPayment.Amount - CPayment.Tip)
							Next
							' A rest of zero or less settles the order; a positive rest only saves
							' the new payment in the Else branch below.
							If AmountRest_ <= 0 Then
								'' Alt gjort opp, kvit brukeren og sett salgskode.
								Order.SetOrderType(DRANEVEX.OrderType.Sale)
								Order.InvoiceDate = Now
								Order.DueDate = Now

								' MachineId chooses the settle group: negative means one group per
								' terminal ID, positive names a fixed group, and 0 matches no
								' case, so the order keeps its saved group.
								Select Case My.Settings.MachineId
									Case Is < 0
										'' Siste skuff som "Maskinen" var koblet til
										If String.IsNullOrWhiteSpace(SteriaPay.payTerminalId) Then
											EventLog.WriteEntry("ALTALIO Service", "TermialId was blank or missing (Order is settled at same group it was saved with)")
										Else
											Dim BankTerminal As New DRANEVEX.SelviFenGroup
											' Looks up the group by a machine ID made of a fixed
											' prefix and the trimmed terminal ID; ID 0 afterwards
											' means none exists yet, so one is created with zero
											' balances and assigned to the order.
											BankTerminal.SetMachineId("Paypoint.connect: " & SteriaPay.payTerminalId.Trim)
											If BankTerminal.ID = 0 Then
												BankTerminal.Name = "Bankterminal " & SteriaPay.payTerminalId.Trim
												BankTerminal.Change = 0
												BankTerminal.CashBalance = 0
												BankTerminal.SetMachineType(DRANEVEX.MachineType.BankTerminal)
												BankTerminal.SetStatus(DRANEVEX.SelviFenGroupStatus.InUse)
												Try
													BankTerminal.AcceptChanges()
													' Assigned only after AcceptChanges succeeds, so a
													' failed insert leaves the order on its old group.
													Order.SelviFenGroup.ID = BankTerminal.ID
												Catch ex As Exception
													EventLog.WriteEntry("ALTALIO Service", "Could not create bank terminal settle group (Order is settled at same group it was saved with): " & ex.Message)
												End Try
											End If
										End If
									Case Is > 0
										'' Spesifisert siste skuff som "Maskinen" var koblet til
										Dim SelviFenGroup As New DRANEVEX.SelviFenGroup(My.Settings.MachineId)
										' A group ID that does not load leaves the order on its
										' saved group and is logged.
										If SelviFenGroup.ID > 0 Then
											Order.SelviFenGroup.ID = SelviFenGroup.ID
										Else
											EventLog.WriteEntry("ALTALIO Service", "Machine Id to use with Paypoint.connect do not exist (Order is settled at same group it was saved with): " & My.Settings.MachineId)
										End If
								End Select
								' Whichever group the order ends up on is marked InUse; a failure
								' to store that is logged but does not stop settlement.
								If Order.SelviFenGroup.Status <> DRANEVEX.SelviFenGroupStatus.InUse Then
									Order.SelviFenGroup.SetStatus(DRANEVEX.SelviFenGroupStatus.InUse)
									Try
										Order.SelviFenGroup.AcceptChanges()
									Catch ex As Exception
										EventLog.WriteEntry("ALTALIO Service", "Could not set selvifengroup to InUse: " & Order.SelviFenGroup.Name)
									End Try
								End If

								Try
									' A failed save sends &H31 with the exception text to the
									' terminal.
									Order.Save()
								Catch ex As Exception
									Dim cmdResult As Integer = SteriaPay.sendStatus(&H31, ex.Message)
									If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on order save (" & cmdResult & ")...")
								End Try

								' The sale is acknowledged with &H30 only once a signature log
								' entry has been generated for it.
								If DRANEVEX.SignatureLog.GenerateSignature(Order) Then
									Dim cmdResult As Integer = SteriaPay.sendStatus(&H30, String.Empty)
									If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus after order save (" & cmdResult & ")...") : Exit Sub
								Else
									' Without a signature the order is turned back into an
									' Estimate with its dates cleared before the terminal gets
									' &H31; if even that save throws, a different &H31 text goes
									' out.
									Order.SetOrderType(DRANEVEX.OrderType.Estimate)
									Order.InvoiceDate = Nothing
									Order.DueDate = Nothing
									Try
										Order.AcceptChanges()
										Dim cmdResult As Integer = SteriaPay.sendStatus(&H31, "Could not make;signature in log")
										If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on Could not make signature (" & cmdResult & ")...")
									Catch ex As Exception
										Dim cmdResult As Integer = SteriaPay.sendStatus(&H31, "Signature error;Contact supplier!")
										If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on Signature error;Contact supplier (" & cmdResult & ")...")
									End Try
								End If
							Else
								Try
									' Partly paid: the new payment is saved and the order stays
									' open; no status is sent when the save succeeds.
									Order.Save()
								Catch ex As Exception
									Dim cmdResult As Integer = SteriaPay.sendStatus(&H31, ex.Message)
									If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on order save (" & cmdResult & ")...")
								End Try
							End If
						Case &H34		' Attempt to refund a cash payment to a card. NOTE!!!!!!! We do not support that now. It is only used to void a payment to the customer (Non authorized in NO)
							Dim cmdResult As Integer
							' A void needs a host reference; without one the terminal gets &H31
							' and nothing changes.
							If String.IsNullOrWhiteSpace(SteriaPay.hostReferenceNumber) Then
								cmdResult = SteriaPay.sendStatus(&H31, "ERROR;No Reference")
								If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus ERROR;No Reference (" & cmdResult & ")...") : Exit Sub
							Else
								Dim FoundPayment As DRANEVEX.CashPayment = Nothing
								For Each CPayment In Order.CashPayments
									' Only non-cash payments (type above Cash) qualify, matched by
									' their stored string reference against paymentRef; the first
									' match wins.
									If CPayment.CashPaymentType > DRANEVEX.CashPaymentType.Cash AndAlso CPayment.StringRef = SteriaPay.paymentRef Then
										FoundPayment = CPayment
										Exit For
									End If
								Next
								If FoundPayment Is Nothing Then
									cmdResult = SteriaPay.sendStatus(&H31, "ERROR;Ref. not found")
									If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus ERROR;Ref. not found (" & cmdResult & ")...") : Exit Sub
								Else
									' The payment is removed in memory and saved only if the order
									' still passes IsValid; otherwise Order.Error goes back with
									' &H31.
									Order.CashPayments.Remove(FoundPayment)
									If Order.IsValid Then
										Try
											Order.Save()
											cmdResult = SteriaPay.sendStatus(&H30, String.Empty)
											If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus after order save (" & cmdResult & ")...")
										Catch ex As Exception
											cmdResult = SteriaPay.sendStatus(&H31, ex.Message)
											If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus on order save (" & cmdResult & ")...")
										End Try
									Else
										cmdResult = SteriaPay.sendStatus(&H31, Order.Error)
										If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus order not valid (" & cmdResult & ")...") : Exit Sub
									End If
								End If
							End If
						Case &H32, &H33, &H35, &H36
							' Recognised but unsupported transaction types are refused with &H31.
							Dim cmdResult As Integer = SteriaPay.sendStatus(&H31, "Not implemented")
							If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus Not implemented (" & cmdResult & ")...") : Exit Sub
					End Select
				End If
			Else
				Dim Result2 As Integer = SteriaPay.sendStatus(&H30, String.Empty)
				If Result2 Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H30 for result>=&H30 (" & Result2 & ")...") : Exit Sub
			End If
		Else
			' A paymentRef that is not an integer is answered with &H32.
			Dim Result2 As Integer = SteriaPay.sendStatus(&H32, "Ugyldig paym.ref;" & PayRef)
			If Result2 Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendStatus &H32 ugyldig ref (" & Result2 & ")...") : Exit Sub
		End If
	End Sub

	Private Sub OnSteriaGet()
		EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Incoming Get")

		' Without the shared service licence flag, the lookup is refused with an empty payment
		' reply carrying &H32.
		If DRANEVEX.Setup.SharedALTALIOService = False Then
			EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Mangler lisens på ALTALIO Service!")
			Dim cmdResult As Integer = SteriaPay.sendPayment(0.ToString("000000000000"), 0, 0, 0, &H32, "Mangler lisens;på ALTALIO service")
			If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & cmdResult & " ved sending av &H32 failure)...")
			Exit Sub
		End If

		Try
			' Conditions are joined with " and " into one filter for SmartList: always
			' Ordertype=0, plus employee, settle group and reference when the terminal supplied
			' them.
			Dim WhereStr As New List(Of String)
			WhereStr.Add("Ordertype=0")
			Dim ID As Integer
			' ID is reused for both parses; a non-numeric operator or trunk value just drops that
			' condition, and a trunk of 0 or less adds none.
			If String.IsNullOrWhiteSpace(SteriaPay.operatorId) = False AndAlso Integer.TryParse(SteriaPay.operatorId, ID) Then WhereStr.Add("EmployeeId=" & ID)
			If String.IsNullOrWhiteSpace(SteriaPay.trunkNumber) = False AndAlso Integer.TryParse(SteriaPay.trunkNumber, ID) AndAlso ID > 0 Then WhereStr.Add("SelviFenGroupId=" & ID)
			If String.IsNullOrWhiteSpace(SteriaPay.enteredReference) = False Then
				' Single quotes are doubled so the reference stays inside the SQL literal; any %
				' or _ the operator typed act as LIKE wildcards, and without them the whole
				' reference must match.
				WhereStr.Add("Reference like '" & SteriaPay.enteredReference.Trim.Replace("'", "''") & "'")
			End If
			Dim Orders As PELLANOR.SmartList(Of DRANEVEX.Order)
			Try
				' A failing query is reported to the terminal as a setup error and ends the
				' lookup.
				Orders = New PELLANOR.SmartList(Of DRANEVEX.Order)(Join(WhereStr.ToArray, " and "))
			Catch ex As Exception
				EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error getting orders (" & ex.Message & ")...")
				Dim cmdResult As Integer = SteriaPay.sendPayment(0.ToString("000000000000"), 0, 0, 0, &H32, "Feil! Sjekk;oppsett i Galderel")
				If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & cmdResult & " ved sending av &H32 failure)...")
				Exit Sub
			End Try
			' Exactly one order is required; finding none or several is refused with &H32, and for
			' several the reply asks for a more precise reference.
			If Orders.Count = 0 Then
				Dim cmdResult As Integer = SteriaPay.sendPayment(0.ToString("000000000000"), 0, 0, 0, &H32, "Fant ingen ordre;på denne ref.")
				If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & cmdResult & " ved sending av &H32 failure)...")
			ElseIf Orders.Count = 1 Then
				Dim DtgErr As String = Service1.CheckDtgOK(Orders(0))
				' A non-empty text from CheckDtgOK blocks the payment and is shown as two
				' 16-character parts: a 20-character text becomes its first 16 characters, ";",
				' then the last 4 padded to 16.
				If String.IsNullOrWhiteSpace(DtgErr) = False Then
					SteriaPay.sendPayment(String.Empty, 0, 0, 0, &H32, If(DtgErr.Length > 16, DtgErr.Substring(0, 16) & ";" & DtgErr.PadRight(32).Substring(16), DtgErr))
				Else
					'' Ordren man vil sjekke
					Dim AmountDue As Decimal = Orders(0).Amount
					' Same balance rule as in OnSteriaResult: payments minus their tips reduce the
					' order amount.
					For Each CPayment In Orders(0).CashPayments
						AmountDue -= CPayment.Amount - CPayment.Tip
					Next
					If AmountDue > 0 Then
						' The receipt is handed over first with setData; then the amount due goes
						' out in hundredths under the 12-digit order ID, e.g. ID 42 with 249.50
						' due gives 000000000042 and 24950.
						Dim cmdResult As Integer = SteriaPay.setData(GetReceipt(Orders(0)), &H31)
						cmdResult = SteriaPay.sendPayment(Orders(0).ID.ToString("000000000000"), AmountDue * 100, 0, 0, &H31, Orders(0).Reference)
						If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & cmdResult & " på ordre " & Orders(0).ID & ")...")
					Else
						' Nothing is left to pay, so the terminal is told the order is already
						' paid.
						Dim cmdResult As Integer = SteriaPay.sendPayment(String.Empty, 0, 0, 0, &H32, "Allerede betalt.;Sjekk i kasse...")
						If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & cmdResult & " på allerede betalt...")
					End If
				End If
			Else
				Dim cmdResult As Integer = SteriaPay.sendPayment(String.Empty, 0, 0, 0, &H32, "Fant flere ref.;Angi mer nøyak.")
				If cmdResult Then EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (Returnerte " & cmdResult & " for å sende feil med ordreliste")
			End If
		Catch ex As Exception
			' Any other exception in the lookup is only logged; the terminal gets no reply from
			' this path.
			EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error sendPayment (" & ex.Message & ")...")
		End Try
	End Sub

	Public Sub EndListen()
		If SteriaPay IsNot Nothing Then
			Try
				' A return of 0 from spgClose counts as a clean stop; any other value is logged as
				' an error.
				Dim cmdResult As Integer = SteriaPay.spgClose()
				If cmdResult = 0 Then
					EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Stopped....")
				Else
					EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error " & cmdResult & " stopping...")
				End If
			Catch ex As Exception
				EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Could not call command spgClose..")
			End Try
			' Runs even when spgClose throws, and the field is cleared so a repeat call skips this
			' block.
			System.Runtime.InteropServices.Marshal.ReleaseComObject(SteriaPay)
			SteriaPay = Nothing
		End If
	End Sub
	''' <summary>
	''' Builds the receipt text sent to the terminal before a payment request, one entry per line;
	''' as a side effect it writes a FinalReceipt log entry for the order.
	''' </summary>
	Private Function GetReceipt(order As DRANEVEX.Order) As String
		Dim retStr As New List(Of String)

		Dim Setup As New DRANEVEX.Setup
		Dim SetupPrinting As New DRANEVEX.SetupPrinting

		' Logging failures are swallowed so the receipt is still returned.
		Try
			DRANEVEX.Log.WriteLog(DRANEVEX.LogTypeEnum.FinalReceipt, My.Computer.Name, My.User.Name, order.ID,
				order.Employee.ID, order.Employee.Name, order.Customer.ID, order.Customer.CustomerNo, Tools.GetCashReceipt(DRANEVEX.LogTypeEnum.FinalReceipt, order, Setup, SetupPrinting), order.Amount, order.SelviFenGroup.ID, True, Nothing)
		Catch ex As Exception

		End Try

		retStr.Add(Setup.Name)
		If String.IsNullOrEmpty(Setup.Name2) = False Then retStr.Add(Setup.Name2)
		retStr.Add(Setup.CompanyNo)
		retStr.Add("")
		' In a single-line If the Else part carries both statements, so a non-sale order gets two
		' header lines.
		If order.OrderType = DRANEVEX.OrderType.Sale Then retStr.Add("Salgskvittering") Else retStr.Add("Foreløpig kvittering") : retStr.Add("IKKE KVITTERING FOR KJØP")
		retStr.Add("")
		retStr.Add(Now.ToShortDateString & " " & Now.ToShortTimeString)
		retStr.Add("Ordrenr: " & order.ID.ToString)
		retStr.Add("Vår ref: " & order.Employee.Name)
		retStr.Add("")
		For Each OLine In order.OrderLines
			' Each order line fills 24 columns: count in 2, a space, the description cut or padded
			' to 11, two spaces, then the amount right-aligned in 8; the Total line below is
			' padded to the same 24.
			retStr.Add(OLine.Count.ToString("0").PadLeft(2) & " " & OLine.Description.PadRight(11).Substring(0, 11) & "  " & OLine.Amount.ToString("# ##0.00").PadLeft(8))
		Next
		retStr.Add(("Total " & order.Amount.ToString("# ##0.00")).PadLeft(24))
		retStr.Add("")
		' Normal VAT rows print rate, base and VAT on two lines; other VAT types print one line
		' with only the amount.
		For Each VCol In order.VatSpecification
			If VCol.VatType = DRANEVEX.VatTypeEnum.Normal Then
				retStr.Add(" Herav " & VCol.Percentage.ToString("0.#") & "% mva")
				retStr.Add("( gr.lag " & VCol.Amount.ToString("n") & ") " & VCol.Vat.ToString("n"))
			Else
				retStr.Add(" Ikke fradr.ber. (" & VCol.Amount.ToString("n") & ")")
			End If
		Next
		retStr.Add("")

		' AmountPaid starts at the order amount and ends as what is still owed: a positive value
		' prints an amount to pay, a negative one prints change to give back, and zero prints
		' neither.
		Dim AmountPaid, Tips As Decimal
		AmountPaid = order.Amount
		Tips = 0
		For Each Pay In order.CashPayments
			retStr.Add("  " & Pay.Name.PadLeft(14).Substring(0, 14) & "  " & Pay.Amount.ToString("# ##0.00").PadRight(6))
			AmountPaid -= (Pay.Amount - Pay.Tip)
			Tips += Pay.Tip
		Next
		' Tips are summed separately and listed only when their total is above zero.
		If Tips > 0 Then
			'' Tips som skal leveres ut.
			retStr.Add("")
			retStr.Add("  Tips          " & Tips.ToString("# ##0.00").PadRight(8))
		End If
		If AmountPaid > 0 Then
			retStr.Add("")
			retStr.Add("      Å betale " & AmountPaid.ToString("# ##0.00"))
		ElseIf AmountPaid < 0 Then
			retStr.Add("")
			retStr.Add("      Tilbake " & (-AmountPaid).ToString("# ##0.00"))
		End If

		If String.IsNullOrWhiteSpace(order.RecieptText) = False Then
			retStr.Add("")
			' Receipt text is split on CR only; each part becomes its own receipt line.
			For Each rLine In order.RecieptText.Split(vbCr)
				retStr.Add(rLine)
			Next
		End If
		' Lines are joined with LF into the single string passed to setData.
		Return Join(retStr.ToArray, vbLf)
	End Function
End Class
