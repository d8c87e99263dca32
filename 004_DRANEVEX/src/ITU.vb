' Talks to a card payment terminal over a serial line using frames of DLE STX, payload, DLE ETX
' and a one-byte XOR checksum, each confirmed by a single acknowledge byte. FindITU probes each
' serial port with TestPort. SendAmount, Reconciliation, BalanceInquiry and ClearPrintBuffer each
' open ComPort at BaudRate with even parity, 8 data bits and one stop bit, send one command
' through SendCommand, then loop on RecieveCommand. That loop dispatches on each reply's first
' character until a "D" result frame or a timeout ends the exchange. Results land in shared fields
' read back through the properties, so a caller reads them after a call returns and before the
' next call overwrites them. Each call blocks the calling thread, and RecieveCommand alone can
' wait up to 60 seconds for a frame to start.
Imports System.IO.Ports
Imports ucInndata
Imports System.ComponentModel
Public Class ITU

#Region " Properties "
  ''' <summary>
  ''' Last error text. It is set by whichever step failed and cleared only by TestPort and a
  ''' successful SendDeviceAttribute, so after a successful SendAmount it may still hold an earlier
  ''' message.
  ''' </summary>
  Public ReadOnly Property [Error] As String
    Get
      Return mError
    End Get
  End Property
  ''' <summary>
  ''' Totals per issuer ID in currency units, filled only by Reconciliation. BalanceInquiry and
  ''' ClearPrintBuffer replace it with an empty dictionary once their command is acknowledged.
  ''' </summary>
  Public ReadOnly Property IssuerAmounts As Dictionary(Of Integer, Decimal)
    Get
      Return mIssuerAmounts
    End Get
  End Property

  Private mAmount As Decimal
  Private mTipAmount As Decimal
  Private mError As String
  Private mRecieptText As String
  Private mStatusText As String
  Private mComPort As String
  Private mBaudRate As Integer
  ''' <summary>
  ''' Parsed from SendAmount's result frame. An unparsable value becomes 0 because TryParse writes 0
  ''' on failure.
  ''' </summary>
  Private mCardIssuerID As Integer
  Private mIssuerAmounts As New Dictionary(Of Integer, Decimal)
  Public ReadOnly Property CardIssuerID As Integer
    Get
      Return mCardIssuerID
    End Get
  End Property
  Private mAccumulatorUpdate As ITUAccumulatorUpdateEnum
  Public ReadOnly Property AccumulatorUpdate As ITUAccumulatorUpdateEnum
    Get
      Return mAccumulatorUpdate
    End Get
  End Property
  ''' <summary>
  ''' Updated only when the result frame is longer than four characters; otherwise the previous
  ''' sale's value stays.
  ''' </summary>
  Private mVerificationMethod As ITUVerificationMethod
  Public ReadOnly Property VerificationMethod As ITUVerificationMethod
    Get
      Return mVerificationMethod
    End Get
  End Property
  ''' <summary>
  ''' Input to SendAmount in currency units (sent as hundredths). Afterwards it is replaced by the
  ''' amount the terminal reports, when that amount is above zero.
  ''' </summary>
  Public Property Amount() As Decimal
    Get
      Return mAmount
    End Get
    Set(ByVal Value As Decimal)
      mAmount = Value
    End Set
  End Property
  ''' <summary>
  ''' Reset to 0 at the start of each SendAmount and set only from a positive tip field in the
  ''' result frame.
  ''' </summary>
  Public ReadOnly Property TipAmount() As Decimal
    Get
      Return mTipAmount
    End Get
  End Property
  ''' <summary>
  ''' Built from the text of each "B" frame after ToNorwegian, concatenated as received with no
  ''' separator added. Cleared at the start of each terminal operation except FindITU.
  ''' </summary>
  Public ReadOnly Property RecieptText() As String
    Get
      Return mRecieptText
    End Get
  End Property
  Public ReadOnly Property StatusText() As String
    Get
      Return mStatusText
    End Get
  End Property
  ''' <summary>
  ''' Port name used by every operation except FindITU. FindITU returns the name it finds but does
  ''' not store it here, so the caller has to.
  ''' </summary>
  Public Property ComPort() As String
    Get
      Return mComPort
    End Get
    Set(ByVal Value As String)
      mComPort = Value
    End Set
  End Property
  ''' <summary>
  ''' FindITU replaces 0 with 9600; the other operations open the port with the value as it stands.
  ''' </summary>
  Public Property BaudRate() As Integer
    Get
      Return mBaudRate
    End Get
    Set(ByVal Value As Integer)
      mBaudRate = Value
    End Set
  End Property
  Private mOperator As Integer
  ''' <summary>
  ''' Sent as a fixed four-digit field via ToString("0000"), e.g. 42 becomes "0042". A fifth digit
  ''' would shift every following field of the command, hence the range check.
  ''' </summary>
  Public Property ITUOperator As Integer
    Get
      Return mOperator
    End Get
    Set(ByVal value As Integer)
      If value < 0 OrElse value > 9999 Then Throw New WarningException("ITU operator must be from 0 to 9999")
      mOperator = value
    End Set
  End Property

#End Region

#Region " Events "
  ''' <summary>
  ''' Raised synchronously on the calling thread during the blocking operations. FindITU passes its
  ''' whole accumulated log each time; the other methods mostly pass just the latest message.
  ''' </summary>
  Public Event StatusTextChanged(ByVal e As String)

#End Region

#Region " Find ITU "
  ''' <summary>
  ''' Tries each serial port the system reports and returns the first whose terminal answers
  ''' TestPort's handshake, or an empty string if none does. Open failures and exceptions from
  ''' TestPort are caught per port and appended to the status log, so one bad port doesn't stop the
  ''' scan.
  ''' </summary>
  Public Function FindITU() As String
    ' Stores the default in the field, so later operations use 9600 too.
    If mBaudRate = 0 Then mBaudRate = 9600
    mStatusText = String.Empty
    For Each ComPort As String In My.Computer.Ports.SerialPortNames
      mStatusText &= "Sjekker " & ComPort & "..."
      RaiseEvent StatusTextChanged(mStatusText)
      Try
        ' The Using block closes the port again before the name is returned, leaving it free for
        ' later operations to open.
        Using Connection As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(ComPort, mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
          If TestPort(Connection) Then
            mStatusText &= vbNewLine & vbNewLine & "Bankterminal funnet på " & ComPort
            RaiseEvent StatusTextChanged(mStatusText)
            Return ComPort
          Else
            ' mError here is the text TestPort built for this port.
            mStatusText &= mError & vbNewLine
          End If
        End Using
      Catch ex As Exception
        mStatusText &= ex.Message & vbNewLine
      End Try
    Next
    mStatusText &= "Ingen bankterminal funnet med " & mBaudRate & " som hastighet"
    RaiseEvent StatusTextChanged(mStatusText)
    Return String.Empty
  End Function

#End Region

#Region " Test Port "
  ''' <summary>
  ''' Sends a device-attribute message and reads up to two replies. The first is a "b" status frame
  ''' whose second and third characters must be spaces; the second is a "D" frame that is
  ''' acknowledged and whose second character must be a space. Returns True as soon as any first
  ''' reply frame arrives, even when its content reports problems, which are only described in
  ''' mError. False means the terminal never acknowledged or answered. An empty reply, or a "b"
  ''' reply shorter than three characters, throws, and FindITU's Catch records the message.
  ''' </summary>
  Private Function TestPort(ByVal ComPort As IO.Ports.SerialPort) As Boolean
    Dim Command As String = "aGaldeRel         PCKECR0000001.00 05.08.01 24992  1"
    mError = String.Empty
    ' Command is passed ByRef to RecieveCommand and replaced by the received frame, so after a
    ' successful receive it no longer holds the sent text.
    Select Case SendCommand(ComPort, Command)
      Case SendResult.OK
        Select Case RecieveCommand(ComPort, Command)
          Case ReceiveResult.OK
            If Command.Chars(0) = "b" Then
              If Command.Chars(1) <> " " Then mError &= "Intern test i bankterminal feilet" & vbNewLine
              If Command.Chars(2) <> " " Then mError &= "Bank Offline" & vbNewLine
              Select Case RecieveCommand(ComPort, Command)
                Case ReceiveResult.OK
                  If Command.Chars(0) = "D" Then
                    ' Acknowledges the "D" frame at message level. ChrW(&H5B) & "00" & ChrW(&H5D)
                    ' builds the same string as the literal "[00]" used elsewhere in this class.
                    SendCommand(ComPort, ChrW(&H5B) & "00" & ChrW(&H5D))
                    If Command.Chars(1) <> " " Then mError &= "Klargjøring ikke ok (localmode message)" & vbNewLine
                  Else
                    mError &= "Annen beskjed enn localmode etter klargjøring" & vbNewLine
                  End If
                Case ReceiveResult.DleTimeout
                  mError &= "Ingen beskjed om localmode etter klargjøring" & vbNewLine
                Case ReceiveResult.T2
                  mError &= "Timeout på beskjed om localmode etter klargjøring" & vbNewLine
              End Select
            Else
              mError = "Init feilet: " & Command
            End If
            Return True
          Case ReceiveResult.DleTimeout
            mError = "Ikke tilbakemelding fra terminal ved klargjøring" & vbNewLine
            Return False
          Case ReceiveResult.T2
            mError = "Timeout ved klargjøring" & vbNewLine
            Return False
        End Select
      Case SendResult.Nak
        mError = "Kommunikasjonsfeil ved klargjøring av terminal" & vbNewLine
        Return False
      Case SendResult.Timeout
        mError = "Ikke svar fra terminal ved klargjøring" & vbNewLine
        Return False
    End Select
  End Function

#End Region

#Region " Balance Inquiry "
  ''' <summary>
  ''' Sends command code "15" and then serves the terminal's messages until a "D" result frame or a
  ''' timeout. Returns TransactionOK when the result's second character is a space, and
  ''' TransactionRejected for a "[03]" reply or any other result. Send or receive failures give
  ''' NoContactWithTerminal. Frames of unknown type are shown in a message box, which blocks the
  ''' exchange until dismissed.
  ''' </summary>
  Public Function BalanceInquiry() As ITUReconciliationEnum
    Using Connection As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(mComPort, mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
      ' Layout is "S", a fixed zero block, the four-digit operator, the two-digit command code,
      ' then the same separator character Reconciliation splits "I" records on. With operator 7
      ' the tail reads "0007" & "15" & separator.
      Dim Command As Object = "S00000000000000000000" & mOperator.ToString("0000") & "15" & ChrW(&H1C)
      Select Case SendCommand(Connection, Command)
        Case SendResult.OK
          ' Reset only after the command is acknowledged, so a failed send keeps earlier totals.
          ' This operation never adds to the dictionary, so a completed call leaves it empty.
          mIssuerAmounts = New Dictionary(Of Integer, Decimal)
          mRecieptText = String.Empty
          ' Only a Return leaves this loop; every other path waits for the next frame.
          While True
            Select Case RecieveCommand(Connection, Command)
              Case ReceiveResult.OK
                Select Case Left(Command, 1)
                  ' A frame starting with "`" asks for the device attributes, and failing to send
                  ' them ends the operation.
                  Case "`"
                    If Not SendDeviceAttribute(Connection) Then Return ITUReconciliationEnum.NoContactWithTerminal
                  Case "["
                    ' Any other "[" reply is ignored and the loop keeps waiting.
                    If Command = "[00]" Then
                      mStatusText = "balance inquiry kommando OK"
                      RaiseEvent StatusTextChanged(mStatusText)
                    ElseIf Command = "[03]" Then
                      mError = "Svar fra terminal at kommando ikke kunne kjøres"
                      Return ITUReconciliationEnum.TransactionRejected
                    End If
                  Case "I"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    Select Case Mid(Command, 2, 2)
                      Case "01", "02"
                      Case "03"
                      Case "07"
                        ' Substring(10) drops the first ten characters before raising the event;
                        ' StatusText itself is not updated. A shorter "I07" frame would throw out
                        ' of the method, and the Using block would still close the port.
                        RaiseEvent StatusTextChanged(Command.Substring(10))
                    End Select
                  Case "D"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    ' Mid is 1-based, so this tests the second character; a space means success.
                    If Mid(Command, 2, 1) = " " Then
                      Return ITUReconciliationEnum.TransactionOK
                    Else
                      mError = "Feilmelding i retur av balance inquiry kommando"
                      Return ITUReconciliationEnum.TransactionRejected
                    End If
                  Case "A"
                    SendCommand(Connection, "[00]")
                    ' Mid(Command, 5) skips the first four characters of display and print frames.
                    mStatusText = ToNorwegian(Mid(Command, 5))
                    RaiseEvent StatusTextChanged(mStatusText)
                  Case "B"
                    mRecieptText &= ToNorwegian(Mid(Command, 5))
                    SendCommand(Connection, "[00]")
                  Case "C"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                  Case Else
                    MsgBox(Command)

                End Select
              Case ReceiveResult.DleTimeout
                mError = "Ikke svar fra terminal etter sendt balance inquiry kommando"
                Return ITUReconciliationEnum.NoContactWithTerminal
              Case ReceiveResult.T2
                mError = "Kommunikasjons problemer med terminal etter sendt balance inquiry kommando"
                Return ITUReconciliationEnum.NoContactWithTerminal
            End Select
          End While
        Case SendResult.Nak
          mError = "Kommunikasjons feil ved beskjed om å kjøre balance inquiry kommando"
          Return ITUReconciliationEnum.NoContactWithTerminal
        Case SendResult.Timeout
          mError = "Timeout ved beskjed om å kjøre balance inquiry kommando"
          Return ITUReconciliationEnum.NoContactWithTerminal
      End Select
    End Using
  End Function
#End Region

#Region " ClearPrintBuffer "
  '11 = Empty terminal print buffer
  Public Function ClearPrintBuffer() As ITUReconciliationEnum
    ' Same exchange as BalanceInquiry but with command code "11". Reply handling, return values,
    ' the IssuerAmounts reset and the message-box fallback all match it; only the messages differ.
    Using Connection As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(mComPort, mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
      Dim Command As Object = "S00000000000000000000" & mOperator.ToString("0000") & "11" & ChrW(&H1C)
      Select Case SendCommand(Connection, Command)
        Case SendResult.OK
          mIssuerAmounts = New Dictionary(Of Integer, Decimal)
          mRecieptText = String.Empty
          While True
            Select Case RecieveCommand(Connection, Command)
              Case ReceiveResult.OK
                Select Case Left(Command, 1)
                  Case "`"
                    If Not SendDeviceAttribute(Connection) Then Return ITUReconciliationEnum.NoContactWithTerminal
                  Case "["
                    If Command = "[00]" Then
                      mStatusText = "Empty terminal print buffer kommando OK"
                      RaiseEvent StatusTextChanged(mStatusText)
                    ElseIf Command = "[03]" Then
                      mError = "Svar fra terminal at kommando ikke kunne kjøres"
                      Return ITUReconciliationEnum.TransactionRejected
                    End If
                  Case "I"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    Select Case Mid(Command, 2, 2)
                      Case "01", "02"
                      Case "03"
                      Case "07"
                        RaiseEvent StatusTextChanged(Command.Substring(10))
                    End Select
                  Case "D"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    If Mid(Command, 2, 1) = " " Then
                      Return ITUReconciliationEnum.TransactionOK
                    Else
                      mError = "Feilmelding i retur av Empty terminal print buffer kommando"
                      Return ITUReconciliationEnum.TransactionRejected
                    End If
                  Case "A"
                    SendCommand(Connection, "[00]")
                    mStatusText = ToNorwegian(Mid(Command, 5))
                    RaiseEvent StatusTextChanged(mStatusText)
                  Case "B"
                    mRecieptText &= ToNorwegian(Mid(Command, 5))
                    SendCommand(Connection, "[00]")
                  Case "C"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                  Case Else
                    MsgBox(Command)

                End Select
              Case ReceiveResult.DleTimeout
                mError = "Ikke svar fra terminal etter sendt Empty terminal print buffer kommando"
                Return ITUReconciliationEnum.NoContactWithTerminal
              Case ReceiveResult.T2
                mError = "Kommunikasjons problemer med terminal etter sendt Empty terminal print buffer kommando"
                Return ITUReconciliationEnum.NoContactWithTerminal
            End Select
          End While
        Case SendResult.Nak
          mError = "Kommunikasjons feil ved beskjed om å kjøre Empty terminal print buffer kommando"
          Return ITUReconciliationEnum.NoContactWithTerminal
        Case SendResult.Timeout
          mError = "Timeout ved beskjed om å kjøre Empty terminal print buffer kommando"
          Return ITUReconciliationEnum.NoContactWithTerminal
      End Select
    End Using
  End Function
#End Region

#Region " Reconciliation "
  ''' <summary>
  ''' Sends command code "10" and, while serving the terminal's frames, sums the amounts in "I"
  ''' frames of type "02" and "03" into IssuerAmounts. Unlike the other operations it opens the port
  ''' itself, so an open failure returns NoContactWithTerminal with the exception text. It also
  ''' answers unknown frame types with "[03]" instead of a message box. Returns on the "D" result
  ''' frame, a "[03]" reply or a timeout.
  ''' </summary>
  Public Function Reconciliation() As ITUReconciliationEnum
    Dim Connection As IO.Ports.SerialPort
    Try
      Connection = My.Computer.Ports.OpenSerialPort(mComPort, mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
    Catch ex As Exception
      mError = "Kunne ikke åpne seriellporten." & vbNewLine & ex.Message
      Return ITUReconciliationEnum.NoContactWithTerminal
    End Try

    ' The empty Catch swallows any exception during the exchange. The function then falls off its
    ' end and returns the zero value of ITUReconciliationEnum, and Finally still disposes the
    ' port.
    Try
      Dim Command As Object = "S00000000000000000000" & mOperator.ToString("0000") & "10" & ChrW(&H1C)
      Select Case SendCommand(Connection, Command)
        Case SendResult.OK
          mIssuerAmounts = New Dictionary(Of Integer, Decimal)
          mRecieptText = String.Empty
          While True
            Select Case RecieveCommand(Connection, Command)
              Case ReceiveResult.OK
                Select Case Left(Command, 1)
                  Case "`"
                    If Not SendDeviceAttribute(Connection) Then Return ITUReconciliationEnum.NoContactWithTerminal
                  Case "["
                    If Command = "[00]" Then
                      mStatusText = "Kjører avslutning... Venter på svar..."
                      RaiseEvent StatusTextChanged(mStatusText)
                    ElseIf Command = "[03]" Then
                      mError = "Svar fra terminal at kommando ikke kunne kjøres"
                      Return ITUReconciliationEnum.TransactionRejected
                    End If
                  ' Status frames starting with "b" are read but neither acted on nor
                  ' acknowledged.
                  Case "b"
                    Select Case Command.Substring(1, 1)
                      Case " "c
                      Case "!"c
                    End Select
                  Case "I"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    ' Types "02" and "03" are parsed the same way and summed into the same
                    ' dictionary; "01" and any other type are only acknowledged.
                    Select Case Mid(Command, 2, 2)
                      Case "01"
                      Case "02"
                        ' Records start at the 12th character (Mid is 1-based) and are separated
                        ' by the same character that ends the sent command.
                        For Each Record As String In Split(Mid(Command, 12), ChrW(&H1C))
                          ' A record needs at least 18 characters for Substring(6, 12) to be
                          ' valid. Shorter ones, such as the empty piece Split yields after a
                          ' trailing separator, are skipped.
                          If Record.Length > 17 Then
                            Dim IssuerAmount As Decimal
                            Dim IssuerID As Integer
                            ' Characters 6 to 17 hold the amount in hundredths and characters 0 to
                            ' 1 hold the issuer ID. E.g. a record starting "04" with
                            ' "000000012550" at offset 6 adds 125.50 to key 4. A failed parse
                            ' gives 0, so an unreadable ID lands under key 0 and an unreadable
                            ' amount adds nothing.
                            Decimal.TryParse(Record.Substring(6, 12), IssuerAmount)
                            Integer.TryParse(Record.Substring(0, 2), IssuerID)
                            If mIssuerAmounts.ContainsKey(IssuerID) Then
                              ' Repeated issuer IDs, within one frame or across frames, are summed
                              ' rather than overwritten.
                              mIssuerAmounts(IssuerID) += IssuerAmount / 100
                            Else
                              mIssuerAmounts.Add(IssuerID, IssuerAmount / 100)
                            End If
                          End If
                        Next
                      Case "03"
                        For Each Record As String In Split(Mid(Command, 12), ChrW(&H1C))
                          If Record.Length > 17 Then
                            Dim IssuerAmount As Decimal
                            Dim IssuerID As Integer
                            Decimal.TryParse(Record.Substring(6, 12), IssuerAmount)
                            Integer.TryParse(Record.Substring(0, 2), IssuerID)
                            If mIssuerAmounts.ContainsKey(IssuerID) Then
                              mIssuerAmounts(IssuerID) += IssuerAmount / 100
                            Else
                              mIssuerAmounts.Add(IssuerID, IssuerAmount / 100)
                            End If
                          End If
                        Next
                      Case Else
                    End Select
                  Case "D"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    If Mid(Command, 2, 1) = " " Then
                      Return ITUReconciliationEnum.TransactionOK
                    Else
                      mError = "Feilmelding i retur av oppgjør..."
                      Return ITUReconciliationEnum.TransactionRejected
                    End If
                  Case "A"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    mStatusText = ToNorwegian(Mid(Command, 5))
                    RaiseEvent StatusTextChanged(mStatusText)
                  Case "B"
                    mRecieptText &= ToNorwegian(Mid(Command, 5))
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                  Case "C"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                  Case Else
                    ' Unknown frame types are refused with "[03]" and the loop keeps waiting.
                    SendCommand(Connection, ChrW(&H5B) & "03" & ChrW(&H5D))
                End Select
              Case ReceiveResult.DleTimeout
                mError = "Ikke svar fra terminal etter sendt oppgjørskommando"
                Return ITUReconciliationEnum.NoContactWithTerminal
              Case ReceiveResult.T2
                mError = "Kommunikasjons problemer med terminal etter sendt oppgjørskommando"
                Return ITUReconciliationEnum.NoContactWithTerminal
            End Select
          End While
        Case SendResult.Nak
          mError = "Kommunikasjons feil ved beskjed om å kjøre oppgjør"
          Return ITUReconciliationEnum.NoContactWithTerminal
        Case SendResult.Timeout
          mError = "Timeout ved beskjed om å kjøre oppgjør"
          Return ITUReconciliationEnum.NoContactWithTerminal
      End Select
    Catch ex As Exception
    Finally
      ' Runs on every exit path, including the Returns inside the loop.
      Connection.Dispose()
    End Try
  End Function
#End Region

#Region " Send Amount "
  ''' <summary>
  ''' Sends a sale amount of the type given by SendAmountType and serves the terminal until the "D"
  ''' result frame. The terminal must first answer the command with the frame "[00]"; otherwise the
  ''' method returns NoContactWithTerminal. The result frame fills AccumulatorUpdate, CardIssuerID,
  ''' VerificationMethod and possibly Amount and TipAmount. TransactionOK is returned when the
  ''' result frame's second character is a space, TransactionNotOK otherwise.
  ''' </summary>
  Public Function SendAmount(ByVal SendAmountType As SendAmountType) As ITUSendAmountEnum

    Using Connection As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(mComPort, mBaudRate, IO.Ports.Parity.Even, 8, IO.Ports.StopBits.One)
      mRecieptText = String.Empty 'Clear reciept text
      mTipAmount = 0 'Clear tip amount
      ' Amount goes in hundredths as 11 digits: 125.50 becomes 12550, sent as "00000012550".
      ' Chr(SendAmountType) adds one character whose code is the enum's numeric value.
      Dim Command As String = "Q00000000000000000000" & mOperator.ToString("0000") & _
      "0" & Chr(SendAmountType) & Format(mAmount * 100, "00000000000") & _
      "0           0           "
      Select Case SendCommand(Connection, Command)
        Case SendResult.OK
          Select Case RecieveCommand(Connection, Command)
            Case ReceiveResult.OK
              ' This first reply acknowledges the amount command itself; only after it does the
              ' loop below serve the transaction frames.
              If Command <> "[00]" Then
                mError = "Terminalen kunne ikke behandle sendt beløp"
                Return ITUSendAmountEnum.NoContactWithTerminal
              End If
            Case ReceiveResult.DleTimeout
              mError = "Mottok ingen bekreftelse på sendt beløp"
              Return ITUSendAmountEnum.NoContactWithTerminal
            Case ReceiveResult.T2
              mError = "Timeout etter sendt beløp"
              Return ITUSendAmountEnum.NoContactWithTerminal
          End Select
          While True
            Select Case RecieveCommand(Connection, Command)
              Case ReceiveResult.OK
                Select Case Left(Command, 1)
                  Case "`"
                    If Not SendDeviceAttribute(Connection) Then Return ITUSendAmountEnum.NoContactWithTerminal
                  Case "b"
                    Select Case Command.Substring(1, 1)
                      Case "!"
                      Case " "
                    End Select
                  Case "D"
                    SendCommand(Connection, ChrW(&H5B) & "00" & ChrW(&H5D))
                    ' The third character (Substring is 0-based) gives the accumulator update
                    ' kind; the second character, checked further down, gives success or failure.
                    Select Case Command.Substring(2, 1)
                      Case " "
                        mAccumulatorUpdate = ITUAccumulatorUpdateEnum.Standard
                      Case "!"
                        mAccumulatorUpdate = ITUAccumulatorUpdateEnum.ManualOfflineBackupSolution
                      Case """"
                        mAccumulatorUpdate = ITUAccumulatorUpdateEnum.Offline
                      Case "0"
                        mAccumulatorUpdate = ITUAccumulatorUpdateEnum.NoUpdate
                      Case Else
                        mAccumulatorUpdate = ITUAccumulatorUpdateEnum.ReservedForFutureUse
                    End Select
                    ' Longer result frames carry the issuer ID in characters 3 to 4 and
                    ' ';'-separated fields after that. A frame of four characters or fewer only
                    ' sets AccumulatorUpdate and the outcome.
                    If Command.Length > 4 Then
                      Integer.TryParse(Command.Substring(3, 2), mCardIssuerID)
                      ' Field indexes count from the start of the whole frame, so field 0 includes
                      ' the leading status characters.
                      Dim Records() As String = Command.Split(";"c)
                      If Records.Length > 2 Then
                        ' Field 2 selects the verification method; a missing or unknown value
                        ' falls back to PinBased.
                        Select Case Records(2)
                          Case "0"
                            mVerificationMethod = ITUVerificationMethod.PinBased
                          Case "1"
                            mVerificationMethod = ITUVerificationMethod.SignatureBased
                          Case "2"
                            mVerificationMethod = ITUVerificationMethod.ePurseTransaction
                          Case "3"
                            mVerificationMethod = ITUVerificationMethod.LoyaltyTransaction
                          Case Else  'desversomhelst
                            mVerificationMethod = ITUVerificationMethod.PinBased
                        End Select
                      Else
                        mVerificationMethod = ITUVerificationMethod.PinBased
                      End If
                      'format (+-)xxxxxxxxxxx - 11 digits
                      Dim TempAmount As Long
                      ' Fields 6 and 9 are amounts in hundredths, e.g. "00000012550" gives 125.50.
                      ' Only a parsed value above zero replaces Amount or sets TipAmount, so zero,
                      ' negative or unreadable fields leave the sent Amount and the cleared tip as
                      ' they were.
                      If Records.Length > 6 Then If Long.TryParse(Records(6), TempAmount) Then If TempAmount > 0 Then mAmount = TempAmount / 100
                      If Records.Length > 9 Then If Long.TryParse(Records(9), TempAmount) Then If TempAmount > 0 Then mTipAmount = TempAmount / 100
                    End If
                    If Mid(Command, 2, 1) = " " Then
                      Return ITUSendAmountEnum.TransactionOK
                    Else
                      Return ITUSendAmountEnum.TransactionNotOK
                    End If
                  Case "A"
                    SendCommand(Connection, "[00]")
                    ' Display text replaces StatusText rather than adding to it, unlike receipt
                    ' text.
                    mStatusText = ToNorwegian(Mid(Command, 5))
                    RaiseEvent StatusTextChanged(mStatusText)
                  Case "B"
                    mRecieptText &= ToNorwegian(Mid(Command, 5))
                    SendCommand(Connection, "[00]")
                  Case "C"
                    SendCommand(Connection, "[00]")
                  Case "I"
                    SendCommand(Connection, "[00]")
                    ' Type "07" carries display text from the 12th character; any other "I" frame
                    ' is shown whole, prefixed with "Kommando: ".
                    If Mid(Command, 2, 2) = "07" Then
                      mStatusText = ToNorwegian(Mid(Command, 12))
                    Else
                      mStatusText = "Kommando: " & Command
                    End If
                    RaiseEvent StatusTextChanged(mStatusText)
                  Case Else
                    ' Unknown frame types are refused with "[03]" and the loop keeps waiting for
                    ' the result.
                    SendCommand(Connection, "[03]")
                End Select
              Case ReceiveResult.DleTimeout
                mError = "Ikke svar fra terminal etter sendt beløp og bekreftelse på mottak"
                Return ITUSendAmountEnum.NoContactWithTerminal
              Case ReceiveResult.T2
                mError = "Kommunikasjons problemer med terminal etter sendt beløp"
                Return ITUSendAmountEnum.NoContactWithTerminal
            End Select
          End While
        Case SendResult.Nak
          mError = "Kommunikasjons feil ved send beløp"
          Return ITUSendAmountEnum.NoContactWithTerminal
        Case SendResult.Timeout
          mError = "Timeout ved send beløp"
          Return ITUSendAmountEnum.NoContactWithTerminal
      End Select
    End Using
  End Function

#End Region

#Region " Send Device Attribute "
  ''' <summary>
  ''' Answers a "`" request from the terminal with a device-attribute message. Only the send is
  ''' checked, with SendCommand's retries; no reply is read here, so the caller's receive loop picks
  ''' up whatever follows. Success clears Error.
  ''' </summary>
  Private Function SendDeviceAttribute(ByVal ComPort As IO.Ports.SerialPort) As Boolean
    Dim Command As String = "aGaldeRel         PCKECR0000001.01 12.01.27 24992  1"
    Select Case SendCommand(ComPort, Command)
      Case SendResult.OK
        mError = String.Empty
        Return True
      Case SendResult.Nak
        mError = "Kommunikasjonsfeil ved DeviceAttribute"
        Return False
      Case SendResult.Timeout
        mError = "Ikke svar fra terminal ved DeviceAttribute"
        Return False
    End Select
  End Function
#End Region

#Region " Send Command "
  ''' <summary>
  ''' Frames Value as DLE STX payload DLE ETX checksum and waits up to one second for a single reply
  ''' byte. An acknowledge byte (6) is answered with byte 4 and returns OK. A negative acknowledge
  ''' (21), any other byte, or a write or read exception causes a resend, for at most four attempts.
  ''' After the fourth failure the outcome of that last attempt is returned: Nak if the terminal
  ''' refused it, Timeout otherwise.
  ''' </summary>
  Private Function SendCommand(ByVal ComPort As IO.Ports.SerialPort, ByVal Value As String) As SendResult
    ' The function name doubles as the result variable, so each attempt's outcome is kept for the
    ' final Return.
    SendCommand = SendResult.Nak
    ' Resets the timeouts because RecieveCommand leaves the port with whatever read timeout it set
    ' last.
    ComPort.ReadTimeout = 1000
    ComPort.WriteTimeout = 1000
    For Retries As Integer = 0 To 3
      Try
        ComPort.Write(ChrW(&H10) & ChrW(&H2) & Value & ChrW(&H10) & ChrW(&H3) & LRC(Value))
      Catch ex As Exception
        SendCommand = SendResult.Timeout
        Continue For
      End Try
      Dim RetVal As Byte
      Try
        RetVal = ComPort.ReadByte  '<Nul>
      Catch ex As Exception
        SendCommand = SendResult.Timeout
        Continue For
      End Try
      Select Case RetVal
        Case 6 'Positiv aknowledge
          ComPort.Write(ChrW(&H4))
          Return SendResult.OK
        Case 21 'Negativ aknowledge
          SendCommand = SendResult.Nak
        Case Else 'Timeout
          SendCommand = SendResult.Timeout
      End Select
    Next Retries
    Return SendCommand
  End Function
#End Region

#Region " Receive Command "
  ''' <summary>
  ''' Reads one framed message into Value and acknowledges it. The first wait for a byte is up to 60
  ''' seconds; later waits for a frame start, after skipped bytes or a refused checksum, are 1.5
  ''' seconds, and running out returns DleTimeout. It skips bytes until a DLE STX pair, collects the
  ''' payload until DLE ETX, then reads the checksum byte. A match is acknowledged with byte 6 and
  ''' the payload returned; a mismatch is answered with byte 21 and the frame awaited again. A
  ''' timeout once a frame has started returns T2. Value is written only on OK, so on failure the
  ''' caller's variable keeps its previous content.
  ''' </summary>
  Private Function RecieveCommand(ByVal ComPort As IO.Ports.SerialPort, ByRef Value As String) As ReceiveResult
    Dim Data As String = String.Empty
    Dim Trace As String = String.Empty
    ComPort.ReadTimeout = 60000
    Do
      Dim RetVal As Byte
      Try
        RetVal = ComPort.ReadByte  '<Nul>
      Catch ex As Exception
        Return ReceiveResult.DleTimeout
      End Try
      Trace &= Chr(RetVal)
      Select Case RetVal
        Case 16 'DLE
          ' After a DLE the next byte must come within 150 ms; anything but STX drops back to
          ' waiting for another DLE.
          ComPort.ReadTimeout = 150
' Re-entered after an acknowledged frame when the terminal at once starts another frame with DLE.
lavajackPosAk:
          Try
            RetVal = ComPort.ReadByte
          Catch ex As Exception
            Return ReceiveResult.T2
          End Try
          Trace &= RetVal
          Select Case RetVal
            Case 2 'STX
              Dim Etx As Boolean = False
              Dim SendLrcPosAck As Boolean = False
              Data = String.Empty
              ' Inside the payload a DLE sets Etx: a second DLE adds one literal DLE, and an ETX
              ' after it ends the payload. E.g. bytes &H41 &H10 &H10 &H42 &H10 &H03 leave three
              ' characters in Data, the middle one a DLE.
              Do
                Try
                  RetVal = ComPort.ReadByte
                Catch ex As Exception
                  Return ReceiveResult.T2
                End Try
                Trace &= RetVal
                If SendLrcPosAck Then
                  ' The checksum is computed over the payload with doubled DLEs already undone,
                  ' the same way SendCommand computes it for outgoing frames.
                  If LRC(Data) = Chr(RetVal) Then
                    Trace &= "<6>"
                    Try
                      ComPort.Write(ChrW(&H6))   'Positiv aknowledge
                    Catch ex As Exception
                      Return ReceiveResult.T2
                    End Try
                    ' Gives the terminal two seconds to react to the acknowledgement; silence
                    ' means the frame stands.
                    ComPort.ReadTimeout = 2000
                    Try
                      RetVal = ComPort.ReadByte '<Nul>
                    Catch ex As Exception
                      Value = Data
                      Return ReceiveResult.OK
                    End Try
                    ' A DLE here means another frame follows at once. It is read instead, and the
                    ' earlier payload is discarded.
                    If RetVal = 16 Then GoTo lavajackPosAk
                    ' Any other byte is consumed and ignored.
                    Value = Data
                    Return ReceiveResult.OK
                  Else
                    Trace &= "<21>"
                    ' After a refused checksum the loop waits, with a 1.5 second limit, for the
                    ' terminal to start the frame again.
                    ComPort.Write(ChrW(&H15))   'Negativ aknowledge, be om ny datautveksling først
                    ComPort.ReadTimeout = 1500
                    GoTo lavajackNegAk
                  End If
                Else
                  Select Case RetVal
                    Case 16 'DLE
                      If Etx Then
                        Data &= Chr(RetVal)
                        Etx = False
                      Else
                        Etx = True
                      End If
                    Case 3 'ETX
                      If Etx Then
                        SendLrcPosAck = True
                        ComPort.ReadTimeout = 2000
                      Else
                        Data &= Chr(RetVal)
                      End If
                    Case Else
                      Data &= Chr(RetVal)
                  End Select
                End If
              Loop
          End Select
      End Select
      ComPort.ReadTimeout = 1500
lavajackNegAk:
    Loop
  End Function
#End Region

#Region " LRC "
  ''' <summary>
  ''' XORs the character codes of the payload, then the DLE and ETX bytes that close the frame. E.g.
  ''' a one-character payload with code &amp;H41 gives &amp;H41 Xor &amp;H10 = &amp;H51, then Xor
  ''' &amp;H03 = &amp;H52. An empty payload gives &amp;H13.
  ''' </summary>
  Private Function LRC(ByVal value As String) As Char
    Dim RetVal As Byte
    For Index As Integer = 0 To value.Length - 1
      RetVal = RetVal Xor Asc(value.Substring(Index, 1))
    Next
    RetVal = RetVal Xor AscW(ChrW(&H10))
    RetVal = RetVal Xor AscW(ChrW(&H3))
    Return Chr(RetVal)
  End Function
#End Region

#Region " ToNorwegian() "
  ''' <summary>
  ''' Swaps six 7-bit character codes in terminal text for six characters above &amp;H7F, one for
  ''' one. No replacement produces a character that a later step replaces, so the order of the steps
  ''' doesn't matter.
  ''' </summary>
  Private Function ToNorwegian(ByVal value As String) As String
    Dim RetVal As String
    RetVal = Replace(value, ChrW(&H5B), ChrW(&HC6))
    RetVal = Replace(RetVal, ChrW(&H5C), ChrW(&HD8))
    RetVal = Replace(RetVal, ChrW(&H5D), ChrW(&HC5))
    RetVal = Replace(RetVal, ChrW(&H7B), ChrW(&HE6))
    RetVal = Replace(RetVal, ChrW(&H7C), ChrW(&HF8))
    RetVal = Replace(RetVal, ChrW(&H7D), ChrW(&HE5))
    Return RetVal
  End Function
#End Region

#Region " MakeBBSCards "
  ''' <summary>
  ''' Creates the card type only when Fetch by BBSID leaves ID at 0. An existing record is left
  ''' exactly as stored, so name or description changes in the list below never reach cards that
  ''' already exist.
  ''' </summary>
  Private Shared Sub MakeItuCard(ByVal BBSID As Integer, ByVal Name As String, _
  ByVal Description As String, ByVal ShowOnSelviFen As Boolean)
    Dim Obj As New ITUCard
    Obj.Fetch("BBSID=" & BBSID)
    If Obj.ID = 0 Then
      Obj.Name = Name
      Obj.BBSID = BBSID
      Obj.Description = Description
      Obj.ShowOnCashSpesification = ShowOnSelviFen
      Obj.Save()
    End If
  End Sub
  ''' <summary>
  ''' Safe to run repeatedly, because each ID is created once. Only IDs 1, 3 and 4 are marked for
  ''' the cash specification. IDs 41 and 47 share the name "Swedbank" but become separate cards,
  ''' since lookup is by BBSID.
  ''' </summary>
  Public Shared Sub MakeBBSCards()
    MakeItuCard(BBSID:=1, Name:="BankAxept", Description:="BankAxept", ShowOnSelviFen:=True)
    MakeItuCard(BBSID:=3, Name:="Visa", Description:="Visa", ShowOnSelviFen:=True)
    MakeItuCard(BBSID:=4, ShowOnSelviFen:=True, Name:="MasterCard", Description:="MasterCard")
    MakeItuCard(BBSID:=5, Name:="AmEx", Description:="American Express", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=6, Name:="Diners", Description:="Diners Club", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=7, Name:="Coop Bedrift", Description:="Coop Bedrift", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=11, Name:="JCB", Description:="JCB", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=12, Name:="Trumf", Description:="Trumf", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=14, Name:="Maestro", Description:="Maestro", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=15, Name:="Lindex", Description:="Lindex", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=16, Name:="Ikano", Description:="Ikano", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=21, Name:="NBBL Partner AS", Description:="NBBL medlemskort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=22, Name:="Gavekort Senter", Description:="Gavekort Senter", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=23, Name:="Gavekort Kjede", Description:="Gavekort Kjede", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=24, Name:="Esso Mastercard", Description:="Esso Mastercard", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=25, Name:="Sentrumskortet", Description:="Sentrumskortet", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=26, Name:="AgriCard", Description:="AgriCard", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=27, Name:="XPonCard", Description:="XPonCard kortsystem", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=28, Name:="Multicard", Description:="Multicard", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=29, Name:="Universal Presentkort", Description:="Universal Presentkort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=30, Name:="Bankaxept(EMV)", Description:="BankAxept(EMV)", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=32, Name:="Resurs Bank", Description:="Resurs Bank", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=34, Name:="NG Bedriftskort", Description:="NG Bedriftskort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=35, Name:="Nets Sentergavekort", Description:="Nets Sentergavekort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=36, Name:="Nets Kjedegavekort", Description:="Nets Kjedegavekort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=38, Name:="Swedbank (Debet/credit)", Description:="Swedbank (Debet/credit)", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=39, Name:="Visa Bankkort", Description:="Visa Bankkort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=40, Name:="MasterCard Bankkort", Description:="MasterCard Bankkort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=41, Name:="Swedbank", Description:="Swedbank", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=43, Name:="S&S Medlemskort", Description:="S&S Medlemskort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=45, Name:="Nordea", Description:="Nordea Finans", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=46, Name:="Handelsbanken", Description:="Handelsbanken Finans", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=47, Name:="Swedbank", Description:="Swedbank", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=48, Name:="SEB", Description:="SEB kort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=49, Name:="Ressurs", Description:="Ressurs Finans", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=50, Name:="Dankort", Description:="Dankort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=51, Name:="Coop Visa", Description:="Coop Visa", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=52, Name:="Payex gavekort", Description:="Payex gavekort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=55, Name:="Trumf Visa", Description:="Trumf Visa", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=56, Name:="Gavekort 1", Description:="Gavekort 1", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=57, Name:="Visa DK", Description:="Visa DK", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=58, Name:="MasterCard DK", Description:="MasterCard DK", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=59, Name:="Maestro DK", Description:="Maestro DK", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=60, Name:="Diners DK", Description:="Diners DK", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=61, Name:="Amex DK", Description:="Amex DK", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=62, Name:="Cashcoms presentkort", Description:="Cashcoms presentkort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=63, Name:="Storcash Bedrift", Description:="Storcash Bedrift", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=64, Name:="PBS Kjedekort", Description:="PBS Kjedekort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=65, Name:="Forbrugsforening", Description:="Forbrugsforening", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=66, Name:="Ikano Finans", Description:="Ikano Finans", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=67, Name:="SparXpres", Description:="SparXpres", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=68, Name:="CUP", Description:="China Unionpay", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=69, Name:="Rikslunchen", Description:="Rikslunchen", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=70, Name:="Kjedekort 1", Description:="Kjedekort 1", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=71, Name:="Collector Credit", Description:="Collector Credit", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=72, Name:="FDM", Description:="FDM", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=73, Name:="Gavekort Senter 2", Description:="Gavekort Senter 2", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=77, Name:="PBS Centerkort", Description:="PBS Centerkort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=78, Name:="PBS Handelstand", Description:="PBS Handelstand", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=79, Name:="LIC Card", Description:="LIC Card", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=80, Name:="Accept Card", Description:="Accept Card", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=81, Name:="Coop Mastercard", Description:="Coop Mastercard", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=82, Name:="Oberthur Gavekort", Description:="Oberthur Gavekort", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=83, Name:="Bunnpris Bedrift", Description:="Bunnpris Bedrift", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=84, Name:="Rikskortet", Description:="Rikskortet", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=85, Name:="KappAhl Club", Description:="KappAhl Club", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=86, Name:="MediaMarkt", Description:="MediaMarkt", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=87, Name:="Statoil MC", Description:="Statoil MC", ShowOnSelviFen:=False)
    MakeItuCard(BBSID:=91, Name:="Visa Prepaid*", Description:="Visa Prepaid*", ShowOnSelviFen:=False)
  End Sub
#End Region

#Region " ENUMS "
  ''' <summary>
  ''' DleTimeout means no frame started in time. T2 means the terminal stopped partway through a
  ''' frame, or the acknowledgement for it could not be written.
  ''' </summary>
  Private Enum ReceiveResult
    OK = 0
    DleTimeout = 1
    T2 = 2
  End Enum
  ''' <summary>
  ''' Timeout also covers any reply byte other than acknowledge or negative acknowledge, and write
  ''' failures.
  ''' </summary>
  Private Enum SendResult
    OK = 0
    Timeout = 1
    Nak = 2
  End Enum
#End Region
End Class
