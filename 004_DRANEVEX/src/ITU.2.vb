''' <summary>
''' Drives a card payment terminal over a serial port using framed, acknowledged messages. Each
''' public operation opens the port and sends one command through SendCommand. It then loops on
''' RecieveCommand, answering each terminal message by its first character, until a final "D"
''' message, a refusal or a timeout decides the result. SendCommand wraps text as DLE STX data DLE
''' ETX plus an LRC check byte and retries until ACK; RecieveCommand unwraps frames, checks the LRC
''' and replies ACK or NAK. Results are left in shared fields read through properties, and progress
''' is pushed through StatusTextChanged; ComPort, BaudRate and ITUOperator must be set first, and
''' FindITU can locate the port.
''' </summary>
Public Class ITU
	''' <summary>
	''' Outcome of RecieveCommand: OK with the frame text in the ByRef argument; DleTimeout when no
	''' opening byte arrives within the current read timeout; T2 when a frame stops partway or the
	''' ACK cannot be written.
	''' </summary>
	Private Enum ReceiveResult
		OK
		DleTimeout
		T2
	End Enum
	''' <summary>
	''' Outcome of SendCommand after its retries: OK once the terminal answers byte 6 (ACK);
	''' otherwise Nak or Timeout according to the last failed attempt.
	''' </summary>
	Private Enum SendResult
		OK
		Timeout
		Nak
	End Enum

	''' <summary>
	''' Amount in currency units. SendAmount sends it as minor units and overwrites it with the
	''' amount the terminal reports, but only when that amount is above zero.
	''' </summary>
	Private mAmount As Decimal
	''' <summary>
	''' Reset to 0 at the start of SendAmount and set only from field 9 of the terminal's final
	''' message.
	''' </summary>
	Private mTipAmount As Decimal
	''' <summary>
	''' Each operation replaces this text, except TestPort, which appends lines to it; callers read
	''' it through Error after a result that is not OK.
	''' </summary>
	Private mError As String
	''' <summary>
	''' Cleared once a command is under way and grown by each "B" message, with national letters
	''' restored by ToNorwegian.
	''' </summary>
	Private mRecieptText As String
	''' <summary>
	''' FindITU appends to it as a running log of the scan; the other operations replace it with the
	''' latest display text from the terminal.
	''' </summary>
	Private mStatusText As String
	Private mComPort As String
	''' <summary>
	''' Zero means unset: FindITU substitutes 9600, while the other operations pass the value to the
	''' port as it is.
	''' </summary>
	Private mBaudRate As Integer

	''' <summary>
	''' Two-digit issuer number from SendAmount's final message. It keeps the previous sale's value
	''' when that message is four characters or shorter.
	''' </summary>
	Private mCardIssuerID As Integer
	''' <summary>
	''' Totals per issuer number in currency units. Every command the terminal accepts in
	''' BalanceInquiry, ClearPrintBuffer or Reconciliation replaces it with an empty dictionary, and
	''' only Reconciliation fills it.
	''' </summary>
	Private mIssuerAmounts As New Dictionary(Of Integer, Decimal)
	''' <summary>
	''' This field and mVerificationMethod are set only when SendAmount reads the final "D" message;
	''' before the first sale they hold the enums' default values.
	''' </summary>
	Private mAccumulatorUpdate As ITUAccumulatorUpdateEnum
	Private mVerificationMethod As ITUVerificationMethod

	''' <summary>
	''' Kept within 0 to 9999 by the ITUOperator setter, so ToString("0000") always yields exactly
	''' four digits for the fixed-width command strings.
	''' </summary>
	Private mOperator As Integer

	Public ReadOnly Property [Error] As String
		Get
			Return Me.mError
		End Get
	End Property

	''' <summary>
	''' Returns the field itself. The next accepted command assigns a new dictionary, so a reference
	''' taken earlier keeps the old totals.
	''' </summary>
	Public ReadOnly Property IssuerAmounts As Dictionary(Of Integer, Decimal)
		Get
			Return Me.mIssuerAmounts
		End Get
	End Property

	Public ReadOnly Property CardIssuerID As Integer
		Get
			Return Me.mCardIssuerID
		End Get
	End Property

	Public ReadOnly Property AccumulatorUpdate As ITUAccumulatorUpdateEnum
		Get
			Return Me.mAccumulatorUpdate
		End Get
	End Property

	Public ReadOnly Property VerificationMethod As ITUVerificationMethod
		Get
			Return Me.mVerificationMethod
		End Get
	End Property

	Public Property Amount() As Decimal
		Get
			Return Me.mAmount
		End Get
		Set(ByVal Value As Decimal)
			Me.mAmount = Value
		End Set
	End Property

	Public ReadOnly Property TipAmount As Decimal
		Get
			Return Me.mTipAmount
		End Get
	End Property

	Public ReadOnly Property RecieptText() As String
		Get
			Return Me.mRecieptText
		End Get
	End Property

	Public ReadOnly Property StatusText As String
		Get
			Return Me.mStatusText
		End Get
	End Property

	Public Property ComPort As String
		Get
			Return Me.mComPort
		End Get
		Set(ByVal Value As String)
			Me.mComPort = Value
		End Set
	End Property

	Public Property BaudRate As Integer
		Get
			Return mBaudRate
		End Get
		Set(ByVal Value As Integer)
			Me.mBaudRate = Value
		End Set
	End Property

	Public Property ITUOperator As Integer
		Get
			Return Me.mOperator
		End Get
		Set(ByVal value As Integer)
			' An out-of-range value throws and leaves the previous operator in place. For example,
			' 12345 would format as five digits and shift every later field in the command
			' strings.
			If value < 0 OrElse value > 9999 Then Throw New System.ComponentModel.WarningException("ITU operator must be from 0 to 9999")
			Me.mOperator = value
		End Set
	End Property

	''' <summary>
	''' Raised synchronously from inside the blocking exchanges, so handlers run on the caller's
	''' thread while the port is still open.
	''' </summary>
	Public Event StatusTextChanged(ByVal e As String)

	''' <summary>
	''' Tries each serial port name the system reports and returns the first one where TestPort
	''' succeeds, or an empty string when none does. Errors opening a port are caught per port, so
	''' the scan continues.
	''' </summary>
	Public Function FindITU() As String
		' Only a BaudRate of zero is replaced; any other value is tried as given on every port.
		If Me.mBaudRate = 0 Then mBaudRate = 9600
		Me.mStatusText = String.Empty

		For Each ComPort As String In My.Computer.Ports.SerialPortNames
			' The status text grows across ports, and each event carries the whole log so far, not
			' just the newest line.
			Me.mStatusText += "Sjekker " & ComPort & "..."
			RaiseEvent StatusTextChanged(Me.mStatusText)

			Try
				' Even parity, 8 data bits and one stop bit are used by every method here. The
				' Using block closes the port also on the early Return below.
				Using SerialPort As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(ComPort, Me.mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
					If Me.TestPort(SerialPort) Then
						Me.mStatusText += vbCrLf & vbCrLf & "Bankterminal funnet på " & ComPort
						RaiseEvent StatusTextChanged(Me.mStatusText)
						Return ComPort
					Else
						' mError at this point holds the lines TestPort collected for this port.
						Me.mStatusText += Me.mError & vbCrLf
					End If
				End Using
			Catch ex As Exception
				Me.mStatusText += ex.Message & vbCrLf
			End Try
		Next

		' The baud rate is named because the scan used only that one speed.
		Me.mStatusText += "Ingen bankterminal funnet med " & Me.mBaudRate & " som hastighet"
		RaiseEvent StatusTextChanged(Me.mStatusText)

		Return String.Empty
	End Function

	''' <summary>
	''' Sends the device attribute frame and reads the terminal's replies. It returns True as soon
	''' as a first reply arrives, whatever that reply says, and leaves any reported problems as
	''' lines in mError; it returns False only when the send fails or no first reply comes.
	''' </summary>
	Private Function TestPort(ByVal ComPort As IO.Ports.SerialPort) As Boolean
		' Value is sent first and then reused as the ByRef target for each reply.
		Dim Value As String = "aGaldeRel         PCKECR0000001.00 05.08.01 24992  1"
		Me.mError = String.Empty

		' SendCommand already retried up to four times, so Nak or Timeout here reflects the last
		' attempt.
		Select Case Me.SendCommand(ComPort, Value)
			Case SendResult.OK
				Select Case Me.RecieveCommand(ComPort, Value)
					Case ReceiveResult.OK
						' In a "b" reply, the second and third characters are status flags, and a
						' space means no fault.
						If Value(0) = "b" Then
							If Value(1) <> " " Then Me.mError += "Intern test i bankterminal feilet" & vbCrLf
							If Value(2) <> " " Then Me.mError += "Bank Offline" & vbCrLf

							' A second message is expected after the "b" reply; its absence is
							' recorded in mError but does not change the True result.
							Select Case Me.RecieveCommand(ComPort, Value)
								Case ReceiveResult.OK
									If Value(0) = "D" Then
										' The "D" message is acknowledged with "[00]" before its
										' flag is checked, and the send result is not examined.
										Me.SendCommand(ComPort, "[00]")
										If Value(1) <> " " Then
											Me.mError += "Klargjøring ikke ok (localmode message)" & vbCrLf
										End If
									Else
										Me.mError += "Annen beskjed enn localmode etter klargjøring" & vbCrLf
									End If
								Case ReceiveResult.DleTimeout
									Me.mError += "Ingen beskjed om localmode etter klargjøring" & vbCrLf
								Case ReceiveResult.T2
									Me.mError += "Timeout på beskjed om localmode etter klargjøring" & vbCrLf
							End Select
						Else
							' A first reply that does not start with "b" replaces mError with the
							' reply text, and the method still returns True below.
							Me.mError = "Init feilet: " & Value
						End If

						Return True
					Case ReceiveResult.DleTimeout
						Me.mError = "Ikke tilbakemelding fra terminal ved klargjøring" & vbCrLf
						Return False
					Case ReceiveResult.T2
						Me.mError = "Timeout ved klargjøring" & vbCrLf
						Return False
				End Select
			Case SendResult.Nak
				Me.mError = "Kommunikasjonsfeil ved klargjøring av terminal" & vbCrLf
				Return False
			Case SendResult.Timeout
				Me.mError = "Ikke svar fra terminal ved klargjøring" & vbCrLf
				Return False
		End Select
	End Function

	''' <summary>
	''' Runs the balance inquiry command and reports how it ended. The command is "S", twenty zeros,
	''' the four-digit operator, a two-digit code and byte 28; it differs from the ClearPrintBuffer
	''' and Reconciliation commands only in that code. For example, operator 7 gives "...0007"
	''' followed by the code.
	''' </summary>
	Public Function BalanceInquiry() As ITUReconciliationEnum
		Using SerialPort As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(Me.mComPort, Me.mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
			' ReturnValue starts as the outgoing command, then is overwritten by each reply that
			' RecieveCommand hands back through its ByRef parameter.
			Dim ReturnValue As Object = "S00000000000000000000" & Me.mOperator.ToString("0000") & "15" & Chr(28)

			Select Case Me.SendCommand(SerialPort, ReturnValue)
				Case SendResult.OK
					' Totals and receipt are reset only after the terminal has acknowledged the
					' command, so a failed send leaves the previous results readable.
					Me.mIssuerAmounts = New Dictionary(Of Integer, Decimal)
					Me.mRecieptText = String.Empty
					' The loop exits only through Return: a "D" message, a "[03]" refusal, a
					' failed device attribute reply or a receive timeout.
					While True
						Select Case Me.RecieveCommand(SerialPort, ReturnValue)
							Case ReceiveResult.OK
								' Messages are told apart by their first character.
								Select Case Left(ReturnValue, 1)
									Case "`"
										' A "`" message is a request for the device attribute
										' frame; after sending it, the loop waits for the next
										' message.
										If Me.SendDeviceAttribute(SerialPort) Then
											Continue While
										Else
											Return ITUReconciliationEnum.NoContactWithTerminal
										End If

									' Bracketed replies are acknowledgement codes: "[00]" means
									' the command was accepted and "[03]" that it cannot be run;
									' any other code is ignored.
									Case "["
										If ReturnValue = "[00]" Then
											mStatusText = "balance inquiry kommando OK"
											RaiseEvent StatusTextChanged(Me.mStatusText)
											Continue While
										ElseIf ReturnValue = "[03]" Then
											Me.mError = "Svar fra terminal at kommando ikke kunne kjøres"
											Return ITUReconciliationEnum.TransactionRejected
										Else
											Continue While
										End If

									' Information messages are acknowledged first. The two
									' characters after "I" give the subtype, and only subtype "07"
									' is published, as the text from the eleventh character,
									' without updating mStatusText.
									Case "I"
										Me.SendCommand(SerialPort, "[00]")

										Select Case Mid(ReturnValue, 2, 2)
											Case "01"

											Case "02"

											Case "03"

											Case "07"
												RaiseEvent StatusTextChanged(ReturnValue.Substring(10))
										End Select
										Continue While

									' The final result. The second character is a space on
									' success, and the message is acknowledged before either
									' Return.
									Case "D"
										Me.SendCommand(SerialPort, "[00]")
										If Mid(ReturnValue, 2, 1) = " " Then
											Return ITUReconciliationEnum.TransactionOK
										Else
											Me.mError = "Feilmelding i retur av balance inquiry kommando"
											Return ITUReconciliationEnum.TransactionRejected
										End If

									' Display text starts at the fifth character and goes through
									' ToNorwegian before being published.
									Case "A"
										Me.SendCommand(SerialPort, "[00]")
										Me.mStatusText = Me.ToNorwegian(Mid(ReturnValue, 5))
										RaiseEvent StatusTextChanged(Me.mStatusText)

										Continue While

									' Receipt lines accumulate in arrival order; here the ACK is
									' sent after the text is stored.
									Case "B"
										Me.mRecieptText += Me.ToNorwegian(Mid(ReturnValue, 5))
										Me.SendCommand(SerialPort, "[00]")

										Continue While

									' "C" messages are only acknowledged; their content is not
									' read.
									Case "C"
										Me.SendCommand(SerialPort, "[00]")

										Continue While

									Case Else
										' An unrecognised message is shown in a dialog box, and
										' the loop then waits for the next message without
										' answering this one.
										MsgBox(ReturnValue)
								End Select
							' Once the command is accepted, a missing or broken reply ends the
							' operation as NoContactWithTerminal.
							Case ReceiveResult.DleTimeout
								Me.mError = "Ikke svar fra terminal etter sendt balance inquiry kommando"
								Return ITUReconciliationEnum.NoContactWithTerminal

							Case ReceiveResult.T2
								Me.mError = "Kommunikasjons problemer med terminal etter sendt balance inquiry kommando"
								Return ITUReconciliationEnum.NoContactWithTerminal
						End Select
					End While

				Case SendResult.Nak
					Me.mError = "Kommunikasjons feil ved beskjed om å kjøre balance inquiry kommando"
					Return ITUReconciliationEnum.NoContactWithTerminal

				Case SendResult.Timeout
					Me.mError = "Timeout ved beskjed om å kjøre balance inquiry kommando"
					Return ITUReconciliationEnum.NoContactWithTerminal

			End Select
		End Using
	End Function

	''' <summary>
	''' Uses the same exchange as BalanceInquiry with its own two-digit code and messages. Once the
	''' command is accepted, it also resets the receipt and the issuer totals.
	''' </summary>
	Public Function ClearPrintBuffer() As ITUReconciliationEnum
		Using SerialPort As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(Me.mComPort, Me.mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
			Dim ReturnValue As Object = "S00000000000000000000" & Me.mOperator.ToString("0000") & "11" & Chr(28)

			Select Case Me.SendCommand(SerialPort, ReturnValue)
				Case SendResult.OK
					Me.mIssuerAmounts = New Dictionary(Of Integer, Decimal)
					Me.mRecieptText = String.Empty

					While True
						Select Case Me.RecieveCommand(SerialPort, ReturnValue)
							Case ReceiveResult.OK
								Select Case Left(ReturnValue, 1)
									Case "`"
										If Me.SendDeviceAttribute(SerialPort) Then
											Continue While
										Else
											Return ITUReconciliationEnum.NoContactWithTerminal
										End If

									Case "["
										If ReturnValue = "[00]" Then
											' This status line replaces mStatusText, so it
											' discards the log that FindITU may have left.
											Me.mStatusText = "Empty terminal print buffer kommando OK"
											RaiseEvent StatusTextChanged(Me.mStatusText)
											Continue While
										ElseIf ReturnValue = "[03]" Then
											Me.mError = "Svar fra terminal at kommando ikke kunne kjøres"
											Return ITUReconciliationEnum.TransactionRejected
										Else
											Continue While
										End If

									Case "I"
										Me.SendCommand(SerialPort, "[00]")

										Select Case Mid(ReturnValue, 2, 2)
											Case "01"

											Case "02"

											Case "03"

											Case "07"
												RaiseEvent StatusTextChanged(ReturnValue.Substring(10))
										End Select
										Continue While

									Case "D"
										Me.SendCommand(SerialPort, "[00]")
										If Mid(ReturnValue, 2, 1) = " " Then
											Return ITUReconciliationEnum.TransactionOK
										Else
											Me.mError = "Feilmelding i retur av Empty terminal print buffer kommando"
											Return ITUReconciliationEnum.TransactionRejected
										End If

									Case "A"
										Me.SendCommand(SerialPort, "[00]")
										Me.mStatusText = Me.ToNorwegian(Mid(ReturnValue, 5))
										RaiseEvent StatusTextChanged(Me.mStatusText)

										Continue While

									Case "B"
										Me.mRecieptText += Me.ToNorwegian(Mid(ReturnValue, 5))
										Me.SendCommand(SerialPort, "[00]")

										Continue While

									Case "C"
										Me.SendCommand(SerialPort, "[00]")

										Continue While

									Case Else
										MsgBox(ReturnValue)
								End Select

							Case ReceiveResult.DleTimeout
								Me.mError = "Ikke svar fra terminal etter sendt Empty terminal print buffer kommando"
								Return ITUReconciliationEnum.NoContactWithTerminal

							Case ReceiveResult.T2
								Me.mError = "Kommunikasjons problemer med terminal etter sendt Empty terminal print buffer kommando"
								Return ITUReconciliationEnum.NoContactWithTerminal
						End Select
					End While

				Case SendResult.Nak
					Me.mError = "Kommunikasjons feil ved beskjed om å kjøre Empty terminal print buffer kommando"
					Return ITUReconciliationEnum.NoContactWithTerminal

				Case SendResult.Timeout
					Me.mError = "Timeout ved beskjed om å kjøre Empty terminal print buffer kommando"
					Return ITUReconciliationEnum.NoContactWithTerminal
			End Select
		End Using
	End Function

	''' <summary>
	''' Runs the reconciliation command and returns how it ended. Along the way it sums per-issuer
	''' totals from "I" messages of subtypes 02 and 03 into IssuerAmounts and collects the receipt.
	''' </summary>
	Public Function Reconciliation() As ITUReconciliationEnum
		Dim SerialPort As IO.Ports.SerialPort
		' The port is opened separately so that a failure to open is reported in mError as
		' NoContactWithTerminal, instead of escaping as an exception.
		Try
			SerialPort = My.Computer.Ports.OpenSerialPort(Me.mComPort, Me.mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
		Catch ex As Exception
			Me.mError = "Kunne ikke åpne seriellporten." & vbCrLf & ex.Message
			Return ITUReconciliationEnum.NoContactWithTerminal
		End Try

		' Using on the existing variable closes the port on every Return below.
		Using SerialPort
			' Any exception during the exchange is caught by the empty Catch at the end. The
			' method then returns the default value of ITUReconciliationEnum, and that path sets
			' no mError.
			Try
				Dim ReturnValue As Object = "S00000000000000000000" & Me.mOperator.ToString("0000") & "10" & Chr(28)

				Select Case Me.SendCommand(SerialPort, ReturnValue)
					Case SendResult.OK
						Me.mIssuerAmounts = New Dictionary(Of Integer, Decimal)
						Me.mRecieptText = String.Empty
						While True
							Select Case Me.RecieveCommand(SerialPort, ReturnValue)
								Case ReceiveResult.OK
									Select Case Left(ReturnValue, 1)
										Case "`"
											If Me.SendDeviceAttribute(SerialPort) Then
												Continue While
											Else
												Return ITUReconciliationEnum.NoContactWithTerminal
											End If

										Case "["
											If ReturnValue = "[00]" Then
												' Status text is published as soon as the command is
												' accepted, while the terminal continues with the
												' long-running operation.
												Me.mStatusText = "Kjører avslutning... Venter på svar..."
												RaiseEvent StatusTextChanged(Me.mStatusText)
												Continue While
											ElseIf ReturnValue = "[03]" Then
												Me.mError = "Svar fra terminal at kommando ikke kunne kjøres"
												Return ITUReconciliationEnum.TransactionRejected
											Else
												Continue While
											End If

										' "b" messages are passed over without a reply.
										Case "b"
											Select Case ReturnValue.Substring(1, 1)
												Case " "c

												Case "!"c

											End Select
											Continue While

										Case "I"
											Me.SendCommand(SerialPort, "[00]")

											Select Case Mid(ReturnValue, 2, 2)
												Case "01"

												Case "02"
													Dim Amount As Decimal
													Dim CardIssuerID As Integer
													' From the twelfth character on, the message holds
													' records separated by byte 28. A record longer than
													' 17 characters has the 18 characters Substring(6,
													' 12) needs: the issuer number in its first two
													' characters and an amount in minor units in
													' characters 7 to 18. For example, a record starting
													' "03" with "000000012500" from index 6 adds 125.00
													' under key 3.
													For Each Line As String In Split(Mid(ReturnValue, 12), Chr(28))
														If Line.Length > 17 Then
															' A failed TryParse sets its output to zero, so an
															' unreadable amount adds 0, and an unreadable issuer
															' number files its amount under key 0.
															Decimal.TryParse(Line.Substring(6, 12), Amount)
															Integer.TryParse(Line.Substring(0, 2), CardIssuerID)
															' Repeated issuer numbers, within one message or
															' across subtypes 02 and 03, are added together
															' rather than replaced.
															If Me.mIssuerAmounts.ContainsKey(CardIssuerID) Then
																Me.mIssuerAmounts(CardIssuerID) += Amount / 100
															Else
																Me.mIssuerAmounts.Add(CardIssuerID, Amount / 100)
															End If
														End If
													Next

												' Parsed exactly as subtype 02, into the same
												' totals.
												Case "03"
													Dim Amount As Decimal
													Dim CardIssuerID As Integer
													For Each Line As String In Split(Mid(ReturnValue, 12), Chr(28))
														If Line.Length > 17 Then
															Decimal.TryParse(Line.Substring(6, 12), Amount)
															Integer.TryParse(Line.Substring(0, 2), CardIssuerID)
															If Me.mIssuerAmounts.ContainsKey(CardIssuerID) Then
																Me.mIssuerAmounts(CardIssuerID) += Amount / 100
															Else
																Me.mIssuerAmounts.Add(CardIssuerID, Amount / 100)
															End If
														End If
													Next

												Case "07"
											End Select

											Continue While

										Case "D"
											Me.SendCommand(SerialPort, "[00]")
											If Mid(ReturnValue, 2, 1) = " " Then
												Return ITUReconciliationEnum.TransactionOK
											Else
												Me.mError = "Feilmelding i retur av oppgjør..."
												Return ITUReconciliationEnum.TransactionRejected
											End If

										Case "A"
											Me.SendCommand(SerialPort, "[00]")
											Me.mStatusText = Me.ToNorwegian(Mid(ReturnValue, 5))
											RaiseEvent StatusTextChanged(Me.mStatusText)

											Continue While

										Case "B"
											Me.mRecieptText += Me.ToNorwegian(Mid(ReturnValue, 5))
											Me.SendCommand(SerialPort, "[00]")

											Continue While

										Case "C"
											Me.SendCommand(SerialPort, "[00]")

											Continue While

										Case Else
											' Unrecognised messages here are answered with "[03]"
											' rather than shown.
											Me.SendCommand(SerialPort, "[03]")
									End Select
								Case ReceiveResult.DleTimeout
									Me.mError = "Ikke svar fra terminal etter sendt oppgjørskommando"
									Return ITUReconciliationEnum.NoContactWithTerminal

								Case ReceiveResult.T2
									Me.mError = "Kommunikasjons problemer med terminal etter sendt oppgjørskommando"
									Return ITUReconciliationEnum.NoContactWithTerminal
							End Select
						End While

					Case SendResult.Nak
						Me.mError = "Kommunikasjons feil ved beskjed om å kjøre oppgjør"
						Return ITUReconciliationEnum.NoContactWithTerminal

					Case SendResult.Timeout
						Me.mError = "Timeout ved beskjed om å kjøre oppgjør"
						Return ITUReconciliationEnum.NoContactWithTerminal
				End Select
			Catch
			End Try
		End Using
	End Function

	''' <summary>
	''' Sends the sale amount and runs the card transaction until the terminal's final "D" message.
	''' On the way it fills the receipt, the status text, the approved and tip amounts and the card
	''' details.
	''' </summary>
	Public Function SendAmount(ByVal SendAmountType As SendAmountType) As ITUSendAmountEnum
		Using SerialPort As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(Me.mComPort, Me.mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
			' Receipt and tip are cleared before anything is sent, so a failed attempt leaves both
			' empty rather than showing the previous sale.
			Me.mRecieptText = String.Empty
			Me.mTipAmount = 0

			' Fixed-width command: "Q", twenty zeros, the four-digit operator, "0", the
			' SendAmountType value as one character, the amount in minor units as eleven digits,
			' and a fixed tail. For example, Amount 123.45 becomes "00000012345".
			Dim ReturnValue As String = "Q00000000000000000000" & Me.mOperator.ToString("0000") & "0" & Chr(SendAmountType) & Format(Me.mAmount * 100, "00000000000") & "0           0           "
			Select Case Me.SendCommand(SerialPort, ReturnValue)
				Case SendResult.OK
					' Unlike the other commands, the first reply must be exactly "[00]"; anything
					' else ends the sale as NoContactWithTerminal.
					Select Case Me.RecieveCommand(SerialPort, ReturnValue)
						Case ReceiveResult.OK
							If ReturnValue <> "[00]" Then
								Me.mError = "Terminalen kunne ikke behandle sendt beløp"
								Return ITUSendAmountEnum.NoContactWithTerminal
							End If
						Case ReceiveResult.DleTimeout
							Me.mError = "Mottok ingen bekreftelse på sendt beløp"
							Return ITUSendAmountEnum.NoContactWithTerminal
						Case ReceiveResult.T2
							Me.mError = "Timeout etter sendt beløp"
							Return ITUSendAmountEnum.NoContactWithTerminal
					End Select

					While True
						Select Case Me.RecieveCommand(SerialPort, ReturnValue)
							Case ReceiveResult.OK
								Select Case Left(ReturnValue, 1)
									Case "`"
										If Me.SendDeviceAttribute(SerialPort) Then
											Continue While
										Else
											Return ITUSendAmountEnum.NoContactWithTerminal
										End If

									Case "b"
										Select Case ReturnValue.Substring(1, 1)
											Case " "

											Case "!"

										End Select
										Continue While

									Case "D"
										Me.SendCommand(SerialPort, "[00]")
										' The third character tells how the terminal's accumulator
										' was updated; any character other than the four listed
										' maps to ReservedForFutureUse.
										Select Case ReturnValue.Substring(2, 1)
											Case " "
												Me.mAccumulatorUpdate = ITUAccumulatorUpdateEnum.Standard
											Case "!"
												Me.mAccumulatorUpdate = ITUAccumulatorUpdateEnum.ManualOfflineBackupSolution
											Case """"
												Me.mAccumulatorUpdate = ITUAccumulatorUpdateEnum.Offline
											Case "0"
												Me.mAccumulatorUpdate = ITUAccumulatorUpdateEnum.NoUpdate
											Case Else
												Me.mAccumulatorUpdate = ITUAccumulatorUpdateEnum.ReservedForFutureUse
										End Select

										' Card details are read only when the message is longer
										' than four characters; otherwise the issuer, verification
										' method and amounts keep their earlier values.
										If ReturnValue.Length > 4 Then
											' The fourth and fifth characters hold the two-digit
											' issuer number.
											Integer.TryParse(ReturnValue.Substring(3, 2), Me.mCardIssuerID)

											' Further fields are separated by ";". Field 2 is the
											' verification method, field 6 the approved amount and
											' field 9 the tip, both amounts in minor units.
											Dim Values() As String = ReturnValue.Split(";"c)

											If Values.Length > 2 Then
												Select Case Values(2)
													Case "0"
														Me.mVerificationMethod = ITUVerificationMethod.PinBased
													Case "1"
														Me.mVerificationMethod = ITUVerificationMethod.SignatureBased
													Case "2"
														Me.mVerificationMethod = ITUVerificationMethod.ePurseTransaction
													Case "3"
														Me.mVerificationMethod = ITUVerificationMethod.LoyaltyTransaction
													Case Else
														' Unknown codes, like a missing field, fall back to
														' PinBased.
														Me.mVerificationMethod = ITUVerificationMethod.PinBased
												End Select
											Else
												Me.mVerificationMethod = ITUVerificationMethod.PinBased
											End If

											Dim Amount As Long
											' Only a positive value replaces mAmount; for example,
											' "15000" sets Amount to 150.
											If Values.Length > 6 AndAlso Long.TryParse(Values(6), Amount) Then
												If Amount > 0 Then Me.mAmount = Amount / 100
											End If

											Dim TipAmount As Long
											' A missing or zero tip field leaves TipAmount at the
											' 0 set at the start.
											If Values.Length > 9 AndAlso Long.TryParse(Values(9), TipAmount) Then
												If TipAmount > 0 Then Me.mTipAmount = TipAmount / 100
											End If
										End If

										' Success depends on the second character alone; the
										' accumulator and card fields are set whether the sale
										' succeeded or not.
										If Mid(ReturnValue, 2, 1) = " " Then
											Return ITUSendAmountEnum.TransactionOK
										Else
											Return ITUSendAmountEnum.TransactionNotOK
										End If

									Case "A"
										Me.SendCommand(SerialPort, "[00]")
										Me.mStatusText = Me.ToNorwegian(Mid(ReturnValue, 5))
										RaiseEvent StatusTextChanged(Me.mStatusText)

										Continue While

									Case "B"
										Me.mRecieptText += Me.ToNorwegian(Mid(ReturnValue, 5))
										Me.SendCommand(SerialPort, "[00]")

										Continue While

									Case "C"
										Me.SendCommand(SerialPort, "[00]")

										Continue While

									Case "I"
										Me.SendCommand(SerialPort, "[00]")
										' Subtype 07 text starts at the twelfth character; other
										' information messages are published raw, with a prefix.
										If Mid(ReturnValue, 2, 2) = "07" Then
											Me.mStatusText = Me.ToNorwegian(Mid(ReturnValue, 12))
										Else
											Me.mStatusText = "Kommando: " & ReturnValue
										End If
										RaiseEvent StatusTextChanged(Me.mStatusText)

										Continue While

									Case Else
										Me.SendCommand(SerialPort, "[03]")
								End Select

							Case ReceiveResult.DleTimeout
								Me.mError = "Ikke svar fra terminal etter sendt beløp og bekreftelse på mottak"
								Return ITUSendAmountEnum.NoContactWithTerminal

							Case ReceiveResult.T2
								Me.mError = "Kommunikasjons problemer med terminal etter sendt beløp"
								Return ITUSendAmountEnum.NoContactWithTerminal

						End Select
					End While

				Case SendResult.Nak
					Me.mError = "Kommunikasjons feil ved send beløp"
					Return ITUSendAmountEnum.NoContactWithTerminal

				Case SendResult.Timeout
					Me.mError = "Timeout ved send beløp"
					Return ITUSendAmountEnum.NoContactWithTerminal
			End Select
		End Using
	End Function

	''' <summary>
	''' Answers a "`" request by sending the device attribute frame. On success it clears mError so
	''' that an earlier message does not linger.
	''' </summary>
	Private Function SendDeviceAttribute(ByVal ComPort As IO.Ports.SerialPort) As Boolean
		Dim Value As String = "aGaldeRel         PCKECR0000001.01 12.01.27 24992  1"

		Select Case Me.SendCommand(ComPort, Value)
			Case SendResult.OK
				Me.mError = String.Empty
				Return True
			Case SendResult.Nak
				Me.mError = "Kommunikasjonsfeil ved DeviceAttribute"
				Return False
			Case SendResult.Timeout
				Me.mError = "Ikke svar fra terminal ved DeviceAttribute"
				Return False
		End Select
	End Function

	''' <summary>
	''' Frames Value as DLE, STX, the text, DLE, ETX and the LRC byte, then waits for one reply
	''' byte. It makes up to four attempts and stops at the first ACK; otherwise the result reflects
	''' the last attempt.
	''' </summary>
	Private Function SendCommand(ByVal ComPort As IO.Ports.SerialPort, ByVal Value As String) As SendResult
		Dim Result As SendResult = SendResult.Nak

		' Each write and each reply read may take at most one second, so a silent terminal costs
		' about four seconds in all.
		ComPort.ReadTimeout = 1000
		ComPort.WriteTimeout = 1000

		For I As Integer = 0 To 3
			Try
				ComPort.Write(Chr(16) & Chr(2) & Value & Chr(16) & Chr(3) & Me.LRC(Value))
			Catch ex As Exception
				Result = SendResult.Timeout
				Continue For
			End Try

			Dim ReadValue As Byte
			Try
				ReadValue = ComPort.ReadByte
			Catch ex As Exception
				Result = SendResult.Timeout
				Continue For
			End Try

			' Byte 6 (ACK) is answered with byte 4 (EOT) to close the exchange, and byte 21 is
			' NAK. Any other byte counts as Timeout and triggers another attempt.
			If ReadValue = 6 Then
				ComPort.Write(Chr(4))
				Return SendResult.OK
			ElseIf ReadValue = 21 Then
				Result = SendResult.Nak
			Else
				Result = SendResult.Timeout
			End If
		Next

		Return Result
	End Function

	''' <summary>
	''' Reads bytes until a complete frame passes its LRC check, then returns the unescaped text
	''' through Value. Bytes before a DLE are skipped, and a bad check byte is answered with NAK
	''' before reading starts over, so the terminal can resend.
	''' </summary>
	Private Function RecieveCommand(ByVal ComPort As IO.Ports.SerialPort, ByRef Value As String) As ReceiveResult
		Dim Data As String = String.Empty
		Dim Cmd As String = String.Empty

		' The first byte may take up to a minute to arrive. After a NAK or a stray byte, the limit
		' is 1.5 seconds; running out of time gives DleTimeout.
		ComPort.ReadTimeout = 60000

10:
		Dim ReadValue As Byte
		Try
			ReadValue = ComPort.ReadByte
		Catch ex As Exception
			Return ReceiveResult.DleTimeout
		End Try

		Cmd += Chr(ReadValue)

		If ReadValue = 16 Then 'DLE
			' Once a DLE has arrived, the next byte must follow within 150 ms, or the result is
			' T2.
			ComPort.ReadTimeout = 150

20:
			Try
				ReadValue = ComPort.ReadByte
			Catch ex As Exception
				Return ReceiveResult.T2
			End Try

			Cmd &= ReadValue

			' Any byte other than STX after a DLE falls through to the resync step at the end.
			If ReadValue = 2 Then 'STX
				' DLENow marks that the previous data byte was a DLE; ETXNow marks that DLE ETX
				' has closed the data, so the next byte is the check byte.
				Dim DLENow As Boolean = False
				Dim ETXNow As Boolean = False
				' Data restarts here, so a frame that follows after the ACK replaces the one just
				' read.
				Data = String.Empty

				While True
					Try
						ReadValue = ComPort.ReadByte
					Catch ex As Exception
						Return ReceiveResult.T2
					End Try

					Cmd &= ReadValue
					If ETXNow Then
						' The check byte is compared with LRC over the unescaped data, so doubled
						' DLEs count once.
						If Me.LRC(Data) = Chr(ReadValue) Then
							Cmd += "<6>"
							Try
								ComPort.Write(Chr(6))
							Catch ex As Exception
								Return ReceiveResult.T2
							End Try

							' After the ACK, a DLE within two seconds means another frame follows,
							' and that frame is read in place of this one. A timeout or any other
							' byte returns the frame just received.
							ComPort.ReadTimeout = 2000
							Try
								ReadValue = ComPort.ReadByte
							Catch ex As Exception
								Value = Data
								Return ReceiveResult.OK
							End Try

							If ReadValue = 16 Then 'DLE
								GoTo 20
							Else
								Value = Data
								Return ReceiveResult.OK
							End If
						Else
							' On a mismatch, NAK is sent and reading restarts from the search for
							' a DLE, with a 1.5-second limit.
							Cmd += "<21>"
							ComPort.Write(Chr(21))
							ComPort.ReadTimeout = 1500
							GoTo 10
						End If
					Else
						Select Case ReadValue
							' Only DLE followed by ETX ends the data; an ETX on its own is kept as
							' a data byte.
							Case 3 'ETX
								If DLENow Then
									ETXNow = True
									ComPort.ReadTimeout = 2000
								Else
									Data += Chr(ReadValue)
								End If

							' Two DLEs in a row stand for one DLE byte in the data.
							Case 16 'DLE
								If DLENow Then
									Data += Chr(ReadValue)
									DLENow = False
								Else
									DLENow = True
								End If

							Case Else
								Data += Chr(ReadValue)
						End Select
					End If
				End While
			End If
		End If

		' A stray first byte, or a DLE not followed by STX, is discarded, and the search for the
		' next DLE continues.
		ComPort.ReadTimeout = 1500
		GoTo 10
	End Function

	''' <summary>
	''' XORs every character of value, then the DLE (16) and ETX (3) that follow the data on the
	''' wire. For example, "[00]" gives 91 xor 48 xor 48 xor 93 = 6, then 6 xor 16 = 22, and 22 xor
	''' 3 = 21.
	''' </summary>
	Private Function LRC(ByVal value As String) As Char
		Dim Result As Byte
		For I As Integer = 0 To value.Length - 1
			Result = Result Xor Asc(value.Substring(I, 1))
		Next
		Result = Result Xor 16
		Result = Result Xor 3

		Return Chr(Result)
	End Function

	''' <summary>
	''' Maps [ \ ] { | } to Æ Ø Å æ ø å in text from the terminal; for example, "Bel|p" becomes
	''' "Beløp".
	''' </summary>
	Private Function ToNorwegian(ByVal value As String) As String
		Return Replace(Replace(Replace(Replace(Replace(Replace(value, "[", "Æ"), "\", "Ø"), "]", "Å"), "{", "æ"), "|", "ø"), "}", "å")
	End Function

#Region " Make card info "
	''' <summary>
	''' Builds a card record for an issuer number only when Fetch with that filter leaves Card.ID at
	''' 0; otherwise nothing is changed or saved.
	''' </summary>
	Private Shared Sub MakeItuCard(ByVal BBSID As Integer, ByVal Name As String, ByVal Description As String, ByVal ShowOnSelviFen As Boolean)
		Dim Card As New ITUCard
		Card.Fetch("BBSID=" & BBSID)
		If Card.ID = 0 Then
			Card.Name = Name
			Card.BBSID = BBSID
			Card.Description = Description
			Card.ShowOnCashSpesification = ShowOnSelviFen
			Card.Save()
		End If
	End Sub

	''' <summary>
	''' Seeds card records for a fixed set of issuer numbers. Only numbers 1, 3 and 4 are marked to
	''' show on the cash specification, and numbers that already resolve to a record are skipped by
	''' MakeItuCard.
	''' </summary>
	Public Shared Sub MakeBBSCards()
		ITU.MakeItuCard(1, "BankAxept", "BankAxept", True)
		ITU.MakeItuCard(3, "Visa", "Visa", True)
		ITU.MakeItuCard(4, "MasterCard", "MasterCard", True)
		ITU.MakeItuCard(5, "AmEx", "American Express", False)
		ITU.MakeItuCard(6, "Diners", "Diners Club", False)
		ITU.MakeItuCard(7, "Coop Bedrift", "Coop Bedrift", False)
		ITU.MakeItuCard(11, "JCB", "JCB", False)
		ITU.MakeItuCard(12, "Trumf", "Trumf", False)
		ITU.MakeItuCard(14, "Maestro", "Maestro", False)
		ITU.MakeItuCard(15, "Lindex", "Lindex", False)
		ITU.MakeItuCard(16, "Ikano", "Ikano", False)
		ITU.MakeItuCard(21, "NBBL Partner AS", "NBBL medlemskort", False)
		ITU.MakeItuCard(22, "Gavekort Senter", "Gavekort Senter", False)
		ITU.MakeItuCard(23, "Gavekort Kjede", "Gavekort Kjede", False)
		ITU.MakeItuCard(24, "Esso Mastercard", "Esso Mastercard", False)
		ITU.MakeItuCard(25, "Sentrumskortet", "Sentrumskortet", False)
		ITU.MakeItuCard(26, "AgriCard", "AgriCard", False)
		ITU.MakeItuCard(27, "XPonCard", "XPonCard kortsystem", False)
		ITU.MakeItuCard(28, "Multicard", "Multicard", False)
		ITU.MakeItuCard(29, "Universal Presentkort", "Universal Presentkort", False)
		ITU.MakeItuCard(30, "Bankaxept(EMV)", "BankAxept(EMV)", False)
		ITU.MakeItuCard(32, "Resurs Bank", "Resurs Bank", False)
		ITU.MakeItuCard(34, "NG Bedriftskort", "NG Bedriftskort", False)
		ITU.MakeItuCard(35, "Nets Sentergavekort", "Nets Sentergavekort", False)
		ITU.MakeItuCard(36, "Nets Kjedegavekort", "Nets Kjedegavekort", False)
		ITU.MakeItuCard(38, "Swedbank (Debet/credit)", "Swedbank (Debet/credit)", False)
		ITU.MakeItuCard(39, "Visa Bankkort", "Visa Bankkort", False)
		ITU.MakeItuCard(40, "MasterCard Bankkort", "MasterCard Bankkort", False)
		ITU.MakeItuCard(41, "Swedbank", "Swedbank", False)
		ITU.MakeItuCard(43, "S&S Medlemskort", "S&S Medlemskort", False)
		ITU.MakeItuCard(45, "Nordea", "Nordea Finans", False)
		ITU.MakeItuCard(46, "Handelsbanken", "Handelsbanken Finans", False)
		ITU.MakeItuCard(47, "Swedbank", "Swedbank", False)
		ITU.MakeItuCard(48, "SEB", "SEB kort", False)
		ITU.MakeItuCard(49, "Ressurs", "Ressurs Finans", False)
		ITU.MakeItuCard(50, "Dankort", "Dankort", False)
		ITU.MakeItuCard(51, "Coop Visa", "Coop Visa", False)
		ITU.MakeItuCard(52, "Payex gavekort", "Payex gavekort", False)
		ITU.MakeItuCard(55, "Trumf Visa", "Trumf Visa", False)
		ITU.MakeItuCard(56, "Gavekort 1", "Gavekort 1", False)
		ITU.MakeItuCard(57, "Visa DK", "Visa DK", False)
		ITU.MakeItuCard(58, "MasterCard DK", "MasterCard DK", False)
		ITU.MakeItuCard(59, "Maestro DK", "Maestro DK", False)
		ITU.MakeItuCard(60, "Diners DK", "Diners DK", False)
		ITU.MakeItuCard(61, "Amex DK", "Amex DK", False)
		ITU.MakeItuCard(62, "Cashcoms presentkort", "Cashcoms presentkort", False)
		ITU.MakeItuCard(63, "Storcash Bedrift", "Storcash Bedrift", False)
		ITU.MakeItuCard(64, "PBS Kjedekort", "PBS Kjedekort", False)
		ITU.MakeItuCard(65, "Forbrugsforening", "Forbrugsforening", False)
		ITU.MakeItuCard(66, "Ikano Finans", "Ikano Finans", False)
		ITU.MakeItuCard(67, "SparXpres", "SparXpres", False)
		ITU.MakeItuCard(68, "CUP", "China Unionpay", False)
		ITU.MakeItuCard(69, "Rikslunchen", "Rikslunchen", False)
		ITU.MakeItuCard(70, "Kjedekort 1", "Kjedekort 1", False)
		ITU.MakeItuCard(71, "Collector Credit", "Collector Credit", False)
		ITU.MakeItuCard(72, "FDM", "FDM", False)
		ITU.MakeItuCard(73, "Gavekort Senter 2", "Gavekort Senter 2", False)
		ITU.MakeItuCard(77, "PBS Centerkort", "PBS Centerkort", False)
		ITU.MakeItuCard(78, "PBS Handelstand", "PBS Handelstand", False)
		ITU.MakeItuCard(79, "LIC Card", "LIC Card", False)
		ITU.MakeItuCard(80, "Accept Card", "Accept Card", False)
		ITU.MakeItuCard(81, "Coop Mastercard", "Coop Mastercard", False)
		ITU.MakeItuCard(82, "Oberthur Gavekort", "Oberthur Gavekort", False)
		ITU.MakeItuCard(83, "Bunnpris Bedrift", "Bunnpris Bedrift", False)
		ITU.MakeItuCard(84, "Rikskortet", "Rikskortet", False)
		ITU.MakeItuCard(85, "KappAhl Club", "KappAhl Club", False)
		ITU.MakeItuCard(86, "MediaMarkt", "MediaMarkt", False)
		ITU.MakeItuCard(87, "Statoil MC", "Statoil MC", False)
		ITU.MakeItuCard(91, "Visa Prepaid*", "Visa Prepaid*", False)
	End Sub
#End Region

End Class
