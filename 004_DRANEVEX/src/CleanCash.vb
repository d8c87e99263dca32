' Reports each order's receipt to a tax control unit and keeps the receipt numbers and control
' codes in the CleanCash table, using either the CleanCash_1_1 component or, when that cannot be
' created, a line-based text protocol over a serial port handled by the nested PosPlus class.
' Start must run first: it fills the shared fields and leaves exactly one of mCC or mPosPlus set,
' and that field then picks the path in Print, IsOperational and LastUnitStatus. Print sends the
' work to Sales, SalesCopy or Proforma. Those three build the same VAT and return-amount fields
' from the order. Sales numbers a receipt inside a database transaction and commits it only after
' the unit accepts the receipt.
Imports System.Data.SqlClient
Imports System.Globalization
Imports PELLANOR
Imports DRANEVEX.CleanCash
Imports System.IO.Ports

''' <summary>
''' Every field the receipt logic uses is Shared, so all callers in the process share one open unit;
''' only disposedValue belongs to an instance.
''' </summary>
Public Class CleanCash
    Implements IDisposable

#Region "Result handling"

    ''' <summary>
    ''' Success results use the five-argument constructor and carry the unit id, control code,
    ''' receipt number and pos id. Failures use the message constructor. CheckVersion also uses the
    ''' message constructor for OK and puts the raw device reply in Message.
    ''' </summary>
    Public Class OperationResult
        Public Enum ResultEnum
            OK
            PrintedBefore
            Failed
            NotInstalled
        End Enum
        Public ReadOnly Property Result As ResultEnum
        Public ReadOnly Property UnitId As String
        Public ReadOnly Property PosId As String
        Public ReadOnly Property ControlCode As String
        Public ReadOnly Property ReceiptId As Integer
        Public ReadOnly Property Message As String

        Public Sub New(result As ResultEnum, unitId As String, controlCode As String, receiptId As Integer, posId As String)
            Me.Result = result
            Me.UnitId = unitId
            Me.ControlCode = controlCode
            Me.ReceiptId = receiptId
            Me.PosId = posId
        End Sub
        Public Sub New(result As ResultEnum, message As String)
            Me.Result = result
            Me.Message = message
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Talks to the serial device one command at a time. Each call opens the port, writes a
    ''' CRLF-terminated line, reads one reply line and closes the port again, so no connection stays
    ''' open between calls. The unit id learned by CheckVersion and the text of the last outcome are
    ''' kept for later use by the shared code.
    ''' </summary>
    Private Class PosPlus
        ''' <summary>
        ''' mLastStatus holds "Success", a raw device reply, a decoded error text or an exception
        ''' message, whichever came from the most recent CheckVersion or Write.
        ''' </summary>
        Private mPort, mCompanyNo, mPosId, mUnitId, mLastStatus As String
        Private mBaudrate As Integer

        Public Function GetUnitId() As String
            Return mUnitId
        End Function

        Public Function GetLastStatus() As String
            Return mLastStatus
        End Function

        ''' <summary>
        ''' The text before the first colon is the port name and the first comma field after it is
        ''' the baud rate. For example "COM3:19200,n,8,1" gives port COM3 at 19200. A field that
        ''' does not parse, as in "COM3:x", gives 9600. The baud rate is only assigned when a colon
        ''' is present.
        ''' </summary>
        Public Sub New(connectionString As String, CompanyNo As String, PosId As String)
            Dim parts As String() = connectionString.Split(":"c)
            mPort = parts(0)
            If parts.Length > 1 Then
                Dim bps = parts(1).Split(","c)
                If Not Int32.TryParse(bps(0), mBaudrate) Then mBaudrate = 9600
            End If
            mCompanyNo = CompanyNo
            mPosId = PosId
        End Sub

        ''' <summary>
        ''' Used by Start as the test that the serial device exists. Only an OK result here makes
        ''' Start keep this instance.
        ''' </summary>
        Public Function CheckVersion() As OperationResult
            Try
                ' Interface: https://posplus.posgo.se/docs/grs-komm-se.html
                ' Beskriver hvordan man kommunisera med GRS-blackbox
                ' Hurtig-referanse: https://posplus.posgo.se/main/docs/grs-description-hurtig-se.html

                Using port = New SerialPort(mPort, mBaudrate, Parity.None, 8, StopBits.One)
                    port.Handshake = Handshake.None
                    ' Each write and read may wait at most 500 ms. A silent device makes ReadLine
                    ' throw a timeout, which the Catch turns into a Failed result with the
                    ' exception text.
                    port.WriteTimeout = 500
                    port.ReadTimeout = 500
                    port.Open()

                    port.Write("ver 0000" & vbCrLf)
                    ' ReadLine returns once the port's NewLine sequence arrives, so the reply must
                    ' end with a line feed to be read before the timeout.
                    Dim messageIn = port.ReadLine

                    ' 0 EN Mikro-ECR_Kurrent_S1.01a VF
                    Dim parts = messageIn.Split(" "c)
                    ' A first space-separated token of "0" means success, and the sixth token
                    ' (index 5) is stored as the unit id that later appears in every successful
                    ' Write result.
                    If parts(0) = "0" Then
                        mUnitId = parts(5)
                        mLastStatus = "Success"
                        Return New OperationResult(OperationResult.ResultEnum.OK, messageIn)
                    Else
                        mLastStatus = messageIn
                        Return New OperationResult(OperationResult.ResultEnum.Failed, messageIn)
                    End If
                End Using
            Catch ex As Exception
                mLastStatus = ex.Message
                Return New OperationResult(OperationResult.ResultEnum.Failed, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Unlike SendReceiptEx, this takes the return amount before the sales amount, and the
        ''' callers pass them in that order. The command line is "kd", then the date, company, pos
        ''' id, receipt number, type word, both amounts and four VAT fields, ending in a fixed
        ''' "0000" field.
        ''' </summary>
        Public Function Write(dt As String, serialNo As Integer, receiptType As String, returnAmount As String, salesAmount As String, vat1 As String, vat2 As String, vat3 As String, vat4 As String) As OperationResult
            Try
                ' Interface: https://posplus.posgo.se/docs/grs-komm-se.html
                ' Beskriver hvordan man kommunisera med GRS-blackbox
                ' Hurtig-referanse: https://posplus.posgo.se/main/docs/grs-description-hurtig-se.html

                Dim messageOut = $"kd {dt} {mCompanyNo} {mPosId} {serialNo} {receiptType} {returnAmount} {salesAmount} {vat1} {vat2} {vat3} {vat4} 0000"

                Using port = New SerialPort(mPort, mBaudrate, Parity.None, 8, StopBits.One)
                    port.Handshake = Handshake.None
                    port.WriteTimeout = 500
                    port.ReadTimeout = 500
                    port.Open()

                    port.Write(messageOut & vbCrLf)
                    Dim messageIn = port.ReadLine

                    ' On success the second reply token is the control code, which Sales stores in
                    ' the database. The result's receipt number is the serialNo that was sent, not
                    ' a value read back from the device.
                    Dim parts = messageIn.Split(" "c)
                    If parts(0) = "0" Then
                        mLastStatus = "Success"
                        Return New OperationResult(OperationResult.ResultEnum.OK, mUnitId, parts(1), serialNo, mPosId)
                    Else
                        ' A failure stores the decoded error text followed by the raw reply in
                        ' brackets, and LastUnitStatus shows that text in serial mode.
                        mLastStatus = GetReturnCodeDescription(parts(0)) & " (" & messageIn & ")"
                        Return New OperationResult(OperationResult.ResultEnum.Failed, messageIn)
                    End If
                End Using
            Catch ex As Exception
                mLastStatus = ex.Message
                Return New OperationResult(OperationResult.ResultEnum.Failed, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Turns the first token of a failed Write reply into readable text. Codes -3 through 25
        ''' have fixed texts, and any other token gets the unknown-code text.
        ''' </summary>
        Private Function GetReturnCodeDescription(returnCode As String) As String
            Select Case returnCode
                Case "-3" : Return "Unknown command"
                Case "-2" : Return "CRC error"
                Case "-1" : Return "Wrong length"
                Case "0" : Return "OK"
                Case "1" : Return "Fel fältantal"
                Case "2" : Return "Fel format på datum"
                Case "3" : Return "Fel format på organisationsnummer"
                Case "4" : Return "Fel format på kassaID"
                Case "5" : Return "Fel format på kvittonummer"
                Case "6" : Return "Fel kvittotyptyp"
                Case "7" : Return "Kvittotyp saknas"
                Case "8" : Return "Fel format på summa minus"
                Case "9" : Return "Fel format på summa total"
                Case "10" : Return "Fel format på moms1"
                Case "11" : Return "Fel format på moms2"
                Case "12" : Return "Fel format på moms3"
                Case "13" : Return "Fel format på moms4"
                Case "14" : Return "Registrering användare – fullt använt"
                Case "15" : Return "Internt skrivfel ECD kvittodata"
                Case "16" : Return "Internt skrivfel STAT kvittodata"
                Case "17" : Return "Internt skrivfel"
                Case "18" : Return "Internt skrivfel STAT registrering användare"
                Case "19" : Return "Internt okänt fel"
                Case "20" : Return "Power fail abort"
                Case "21" : Return "Kvittodata fält försäljningsbelopp och returbelopp relationsfel"
                Case "22" : Return "Fält förekommer efter sista (CRC fältet)"
                Case "23" : Return "Interna räknare saturerade"
                Case "24" : Return "Intern logg full"
                Case "25" : Return "Internt fel realtidsklocka"
                Case Else : Return "* Unknown return code *"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' At most one of mPosPlus and mCC is in use after Start. Print checks mCC first and falls back
    ''' to mPosPlus.
    ''' </summary>
    Private Shared mPosPlus As PosPlus
    Private Shared mCC As CleanCash_1_1.Communication
    ''' <summary>
    ''' With the "0.00" format this gives two decimals and a comma, for example 1234.5 becomes
    ''' "1234,50". That matches the "0,00;0,00" filler used for unused VAT fields.
    ''' </summary>
    Private Shared mNumFormat As NumberFormatInfo = New NumberFormatInfo With {.NumberDecimalDigits = 2, .NumberDecimalSeparator = ","}
    Private Shared mCompanyNo As String
    Private Shared mPosId As String
    ''' <summary>
    ''' Read back from the unit or device when Start succeeds. Sales stores it with each row, and
    ''' the receipt-number counter is kept per UnitId and PosId.
    ''' </summary>
    Private Shared mUnitId As String
    Public Enum ReceiptType
        Sales
        Copy
        Proforma
    End Enum
    ''' <summary>
    ''' Picks the backend by trying to create the CleanCash_1_1 component. If that throws, it falls
    ''' back to the serial device and returns NotInstalled when the version check fails there. The
    ''' two paths allow different pos id lengths and store mPosId differently. Any other exception
    ''' is turned into a Failed result rather than thrown.
    ''' </summary>
    Public Shared Function Start(connectionString As String, CompanyNo As String, PosId As String) As OperationResult
        Try
            ' Closes any component left from an earlier Start before choosing again.
            Close()

            ' Only the length is checked, so the company number must have exactly 10 characters;
            ' the characters themselves are not checked to be digits.
            If CompanyNo.Length <> 10 Then Return New OperationResult(OperationResult.ResultEnum.Failed, "Org.Nr må være 10 siffer")
            Try
                ' Check if CleanCash_1_1.dll is installed
                mCC = New CleanCash_1_1.Communication
            Catch ex As Exception
                ' Check if posplus is installed
                If PosId.Length > 16 Then Return New OperationResult(OperationResult.ResultEnum.Failed, "PosId kan være maks 16 tegn")

                Dim newPosPlus = New PosPlus(connectionString, CompanyNo, PosId)
                ' The shared fields change only after the version check passes, so a failed check
                ' leaves mCompanyNo, mPosId and mUnitId as they were.
                If newPosPlus.CheckVersion.Result = OperationResult.ResultEnum.OK Then
                    mPosPlus = newPosPlus
                    mCompanyNo = CompanyNo
                    mPosId = PosId
                    mUnitId = newPosPlus.GetUnitId
                    Return New OperationResult(OperationResult.ResultEnum.OK, String.Empty)
                End If
                Return New OperationResult(OperationResult.ResultEnum.NotInstalled, String.Empty)
            End Try
            ' The component path appends the 10-character company number to the pos id, so the
            ' 6-character limit keeps the combined id at 16 characters, the same bound the serial
            ' path applies to its pos id.
            If PosId.Length > 6 Then Return New OperationResult(OperationResult.ResultEnum.Failed, "PosId kan være maks 6 tegn når man har installert CleanCash.DLL")

            ' CleanCash_1_1.dll is installed
            Dim res As CleanCash_1_1.CommunicationResult = mCC.Open(connectionString)
            If res = CleanCash_1_1.CommunicationResult.RC_SUCCESS Then
                mCompanyNo = CompanyNo
                ' For example PosId "KASSA1" with CompanyNo "5566778899" is stored as
                ' "KASSA15566778899". Rows written in this mode carry that combined value, and
                ' SalesCopy compares against it.
                mPosId = PosId & CompanyNo
                mUnitId = mCC.UnitId
                Return New OperationResult(OperationResult.ResultEnum.OK, String.Empty)
            Else
                ' A failed Open closes and clears the component so IsDefined reports false and
                ' Print returns NotInstalled.
                mCC.Close()
                mCC = Nothing
                Return New OperationResult(OperationResult.ResultEnum.Failed, res.ToString)
            End If

        Catch ex As Exception
            Return New OperationResult(OperationResult.ResultEnum.Failed, "Unhandled exception: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only the component is released, and mCC is cleared only when its Close reports success.
    ''' mPosPlus is not touched here.
    ''' </summary>
    Public Shared Sub [Close]()
        If mCC IsNot Nothing Then
            If mCC.Close = CleanCash_1_1.CommunicationResult.RC_SUCCESS Then
                mCC = Nothing
            End If
        End If
    End Sub
    Public Shared Function IsDefined() As Boolean
        Return mCC IsNot Nothing OrElse mPosPlus IsNot Nothing
    End Function
    ''' <summary>
    ''' In serial mode this returns True at once without contacting the device. In component mode it
    ''' asks the unit for its status while a status dialog is shown, and it is True only when the
    ''' call succeeds and the unit reports STATUS_OK.
    ''' </summary>
    Public Shared Function IsOperational() As Boolean
        If mPosPlus IsNot Nothing Then Return True
        If Not IsDefined() Then Return False
        Dim dialog = StatusDialog.GetStatusDialog("Sjekker CleanCash enheten...", Nothing)
        Try
            ' Any exception from the status call falls through to the final False. The Finally
            ' still unloads the dialog on every path, including the early returns.
            Dim res As CleanCash_1_1.CommunicationResult = mCC.CheckStatusEx(mCompanyNo, mPosId)
            If res = CleanCash_1_1.CommunicationResult.RC_SUCCESS Then
                If mCC.LastUnitStatus = CleanCash_1_1.CommunicationStatus.STATUS_OK Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' Do Nothing
        Finally
            dialog.unload()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' In serial mode this returns PosPlus's last stored text. In component mode it maps the unit's
    ''' last status to display text and appends the unit's status code list for the warning and
    ''' error states.
    ''' </summary>
    Public Shared ReadOnly Property LastUnitStatus As String
        Get
            If mPosPlus IsNot Nothing Then Return mPosPlus.GetLastStatus
            If Not IsDefined() Then Return "CleanCash er ikke installert"

            Try
                Select Case mCC.LastUnitStatus
                    Case CleanCash_1_1.CommunicationStatus.STATUS_OK : Return "OK"
                    Case CleanCash_1_1.CommunicationStatus.STATUS_UNKNOWN : Return "Ukjent status"
                    Case CleanCash_1_1.CommunicationStatus.STATUS_WARNING : Return "Advarsel (" & mCC.LastUnitStatusCodeList & ")"
                    Case CleanCash_1_1.CommunicationStatus.STATUS_PROTOCOL_ERROR : Return "Protokoll error (" & mCC.LastUnitStatusCodeList & ")"
                    Case CleanCash_1_1.CommunicationStatus.STATUS_ERROR : Return "Error (" & mCC.LastUnitStatusCodeList & ")"
                    Case CleanCash_1_1.CommunicationStatus.STATUS_FATAL_ERROR : Return "Fatal Error (" & mCC.LastUnitStatusCodeList & ")"
                    Case CleanCash_1_1.CommunicationStatus.STATUS_BUSY : Return "Opptatt (" & mCC.LastUnitStatusCodeList & ")"
                    Case Else : Return "Ukjent status: " & CStr(CInt(mCC.LastUnitStatus))
                End Select
            Catch ex As Exception
                Return "Enheten feilet ved forespørsel om siste status"
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when neither backend is set up. Otherwise it reads the code list
    ''' from the component.
    ''' </summary>
    Public Shared ReadOnly Property LastUnitStatusCodeList As String
        Get
            If Not IsDefined() Then Return String.Empty
            Return mCC.LastUnitStatusCodeList
        End Get
    End Property
    ''' <summary>
    ''' Returns NotInstalled before Start has succeeded. Exceptions from the three receipt paths,
    ''' including database errors, become Failed results with the exception message.
    ''' </summary>
    Public Shared Function Print(order As Order, receiptType As ReceiptType) As OperationResult
        If mPosPlus Is Nothing AndAlso Not IsDefined() Then Return New OperationResult(OperationResult.ResultEnum.NotInstalled, String.Empty)
        Try
            Select Case receiptType
                Case ReceiptType.Sales : Return Sales(order)
                Case ReceiptType.Proforma : Return Proforma(order)
                Case ReceiptType.Copy : Return SalesCopy(order)
                Case Else : Return New OperationResult(OperationResult.ResultEnum.Failed, "Illegal receiptType")
            End Select
        Catch ex As Exception
            Return New OperationResult(OperationResult.ResultEnum.Failed, "Unhandled exception: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Gives the order its next receipt number and reports the receipt to the unit. The number is
    ''' kept only if the unit accepts it, and the returned control code is then saved on the order's
    ''' row. Calling it again for the same order yields PrintedBefore and sends nothing.
    ''' </summary>
    Private Shared Function Sales(order As Order) As OperationResult
        Dim vatList As New List(Of String)
        ' Only positive VAT rates are sent, each as "rate;vat", for example 25 and 20 give
        ' "25,00;20,00". The list is filled up to four entries, and only the first four entries
        ' are ever sent.
        For Each vs In order.VatSpecification
            If vs.Percentage > 0 Then
                vatList.Add(vs.Percentage.ToString("0.00", mNumFormat) & ";" & vs.Vat.ToString("0.00", mNumFormat))
            End If
        Next
        While vatList.Count < 4
            vatList.Add("0,00;0,00")
        End While

        Dim amount As Decimal
        ' Adds up the Amount of lines with a negative Count that are not Protected, skipping lines
        ' whose ExternalRef starts with "CP" and whose article has no stock control. The negated
        ' sum is sent as the return amount, so lines totalling -50 are sent as "50,00".
        For Each ol As OrderLine In order.OrderLines
            If ol.Count < 0 AndAlso Not ol.Protected Then
                If ol.ExternalRef.StartsWith("CP") AndAlso Not ol.Article.StockControl Then
                Else
                    amount += ol.Amount
                End If
            End If
        Next

        Using cn As New SqlConnection(Database.CurrentDatabase)
            ' The row is inserted only if the order has none yet. Its ReceiptId is one more than
            ' the highest for the same UnitId and PosId, or 1 for the first receipt. When no row
            ' is inserted the OUTPUT clause returns nothing, and CInt of Nothing gives 0.
            Dim cmd As New SqlCommand("Insert into CleanCash (OrderId, ReceiptId, PosId, UnitId) output inserted.ReceiptId select @OrderId, (select isnull(max(ReceiptId),0)+1 from CleanCash where UnitId=@UnitId and PosId=@PosId), @PosId, @UnitId where not exists (select 1 from CleanCash where OrderId=@OrderId)", cn)
            cmd.Parameters.AddWithValue("OrderId", order.ID)
            cmd.Parameters.AddWithValue("PosId", mPosId)
            cmd.Parameters.AddWithValue("UnitId", mUnitId)
            cn.Open()
            ' The insert stays uncommitted until the unit answers, so a rejected receipt can be
            ' rolled back and its number used again.
            Dim transaction = cn.BeginTransaction()
            cmd.Transaction = transaction
            Dim receiptId As Integer = CInt(cmd.ExecuteScalar)

            ' Zero means the order already had a row, so it has been printed before and nothing is
            ' sent.
            If receiptId = 0 Then
                Return New OperationResult(OperationResult.ResultEnum.PrintedBefore, String.Empty)
            ElseIf mCC IsNot Nothing Then
                ' The component takes the total before the return amount. The date is the invoice
                ' date, or the current time if there is none, formatted as twelve digits from year
                ' down to minute.
                Dim res As CleanCash_1_1.CommunicationResult = mCC.SendReceiptEx(
                    mCompanyNo,
                    mPosId,
                    order.InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMddHHmm"),
                    CStr(receiptId),
                    CleanCash_1_1.CommunicationReceipt.RECEIPT_NORMAL,
                    order.Amount.ToString("0.00", mNumFormat),
                    (-amount).ToString("0.00", mNumFormat),
                    vatList(0), vatList(1), vatList(2), vatList(3))
                If res = CleanCash_1_1.CommunicationResult.RC_SUCCESS Then
                    Dim result = New OperationResult(OperationResult.ResultEnum.OK, mCC.UnitId, mCC.LastControlCode, receiptId, mCC.posId)
                    ' The commit comes before the control-code update, and the update runs without
                    ' a transaction. Clearing cmd.Transaction is needed because the command may no
                    ' longer refer to the completed transaction.
                    transaction.Commit()
                    cmd.Parameters.AddWithValue("ControlCode", result.ControlCode)
                    cmd.CommandText = "Update CleanCash set UnitId=@UnitId, ControlCode=@ControlCode where OrderId=@OrderId"
                    cmd.Transaction = Nothing
                    cmd.ExecuteNonQuery()

                    Return result
                Else
                    ' Rolling back removes the inserted row, so the next attempt for this order
                    ' gets the same receipt number again.
                    transaction.Rollback()
                    Return New OperationResult(OperationResult.ResultEnum.Failed, res.ToString)
                End If
            Else
                ' Same flow as the component branch, except that the PosPlus result, with its
                ' device control code, is returned as is.
                Dim res = mPosPlus.Write(
                    order.InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMddHHmm"),
                    receiptId,
                    "normal",
                    (-amount).ToString("0.00", mNumFormat),
                    order.Amount.ToString("0.00", mNumFormat),
                    vatList(0), vatList(1), vatList(2), vatList(3))
                If res.Result = OperationResult.ResultEnum.OK Then
                    transaction.Commit()
                    cmd.Parameters.AddWithValue("ControlCode", res.ControlCode)
                    cmd.CommandText = "Update CleanCash set UnitId=@UnitId, ControlCode=@ControlCode where OrderId=@OrderId"
                    cmd.Transaction = Nothing
                    cmd.ExecuteNonQuery()

                    Return res
                Else
                    transaction.Rollback()
                    Return res
                End If
            End If
        End Using
    End Function
    ''' <summary>
    ''' Sends a copy of a receipt that Sales has already registered, reusing its stored receipt
    ''' number. A copy is refused when no row exists, when the row is marked as copied, or when the
    ''' current unit or pos id differs from the stored ones.
    ''' </summary>
    Private Shared Function SalesCopy(order As Order) As OperationResult
        Dim vatList As New List(Of String)
        For Each vs In order.VatSpecification
            If vs.Percentage > 0 Then
                vatList.Add(vs.Percentage.ToString("0.00", mNumFormat) & ";" & vs.Vat.ToString("0.00", mNumFormat))
            End If
        Next
        While vatList.Count < 4
            vatList.Add("0,00;0,00")
        End While


        Dim amount As Decimal
        For Each ol As OrderLine In order.OrderLines
            If ol.Count < 0 AndAlso Not ol.Protected Then
                If ol.ExternalRef.StartsWith("CP") AndAlso Not ol.Article.StockControl Then
                Else
                    amount += ol.Amount
                End If
            End If
        Next

        Using cn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As New SqlCommand("Select ReceiptId, PosId, UnitId, CopyPrinted from CleanCash where OrderId=@OrderId", cn)
            cmd.Parameters.AddWithValue("OrderId", order.ID)
            cn.Open()
            Dim reader = cmd.ExecuteReader
            If reader.Read Then
                If reader.GetBoolean(3) = False Then
                    Dim unitId = reader.GetString(2)
                    Dim posId = reader.GetString(1)
                    Dim receiptId = reader.GetInt32(0)
                    ' The reader is closed before any further command runs on this connection,
                    ' because an open reader keeps the connection busy. The later CopyPrinted
                    ' update needs the connection free.
                    reader.Close()
                    ' Both ids must match what Start stored. In component mode the pos id carries
                    ' the appended company number, so a row written in one mode never matches the
                    ' other.
                    If mUnitId = unitId Then
                        If mPosId = posId Then
                            If mCC IsNot Nothing Then
                                Dim res As CleanCash_1_1.CommunicationResult = mCC.SendReceiptEx(
                                                                            mCompanyNo,
                                                                            mPosId,
                                                                            order.InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMddHHmm"),
                                                                            CStr(receiptId),
                                                                            CleanCash_1_1.CommunicationReceipt.RECEIPT_COPY,
                                                                            order.Amount.ToString("0.00", mNumFormat),
                                                                            (-amount).ToString("0.00", mNumFormat),
                                                                            vatList(0), vatList(1), vatList(2), vatList(3))
                                If res = CleanCash_1_1.CommunicationResult.RC_SUCCESS Then
                                    Dim result = New OperationResult(OperationResult.ResultEnum.OK, mCC.UnitId, mCC.LastControlCode, receiptId, mCC.posId)
                                    ' The copy flag is set only after the unit accepts the copy.
                                    ' Because of that flag, a second copy request returns
                                    ' PrintedBefore.
                                    cmd.CommandText = "Update CleanCash set CopyPrinted=1 where OrderId=@OrderId"
                                    cmd.ExecuteNonQuery()
                                    Return result
                                Else
                                    Return New OperationResult(OperationResult.ResultEnum.Failed, res.ToString)
                                End If
                            Else
                                ' The device result is returned directly, and the database row is
                                ' not changed on this path.
                                Dim res = mPosPlus.Write(
                                                    order.InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMddHHmm"),
                                                    receiptId,
                                                    "kopia",
                                                    (-amount).ToString("0.00", mNumFormat),
                                                    order.Amount.ToString("0.00", mNumFormat),
                                                    vatList(0), vatList(1), vatList(2), vatList(3))
                                Return res
                            End If
                        Else
                            Return New OperationResult(OperationResult.ResultEnum.Failed, "Cannot print copy from this machine. Must print copy from " & posId)
                        End If
                    Else
                        Return New OperationResult(OperationResult.ResultEnum.Failed, "Cannot print copy from this machine. Must print copy from " & posId)
                    End If
                Else
                    reader.Close()
                    Return New OperationResult(OperationResult.ResultEnum.PrintedBefore, "Printed before")
                End If
            Else
                reader.Close()
                Return New OperationResult(OperationResult.ResultEnum.Failed, "Not printed before")
            End If
        End Using
    End Function
    ''' <summary>
    ''' Sends a pro-forma receipt without touching the database, so no receipt number is used up and
    ''' repeated calls send again each time.
    ''' </summary>
    Private Shared Function Proforma(order As Order) As OperationResult
        Dim vatList As New List(Of String)
        For Each vs In order.VatSpecification
            If vs.Percentage > 0 Then
                vatList.Add(vs.Percentage.ToString("0.00", mNumFormat) & ";" & vs.Vat.ToString("0.00", mNumFormat))
            End If
        Next
        While vatList.Count < 4
            vatList.Add("0,00;0,00")
        End While

        Dim amount As Decimal
        For Each ol As OrderLine In order.OrderLines
            If ol.Count < 0 AndAlso Not ol.Protected Then
                If ol.ExternalRef.StartsWith("CP") AndAlso Not ol.Article.StockControl Then
                Else
                    amount += ol.Amount
                End If
            End If
        Next

        If mCC IsNot Nothing Then
            ' The order ID stands in for the receipt number, because pro-forma receipts get no
            ' number from the CleanCash table.
            Dim res As CleanCash_1_1.CommunicationResult = mCC.SendReceiptEx(
                mCompanyNo,
                mPosId,
                order.InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMddHHmm"),
                CStr(order.ID),
                CleanCash_1_1.CommunicationReceipt.RECEIPT_PRO_FORMA,
                order.Amount.ToString("0.00", mNumFormat),
                (-amount).ToString("0.00", mNumFormat),
                vatList(0), vatList(1), vatList(2), vatList(3))
            If res = CleanCash_1_1.CommunicationResult.RC_SUCCESS Then
                Return New OperationResult(OperationResult.ResultEnum.OK, mCC.UnitId, mCC.LastControlCode, order.ID, mCC.posId)
            Else
                Return New OperationResult(OperationResult.ResultEnum.Failed, res.ToString)
            End If
        Else
            Return mPosPlus.Write(
                order.InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMddHHmm"),
                order.ID,
                "profo",
                (-amount).ToString("0.00", mNumFormat),
                order.Amount.ToString("0.00", mNumFormat),
                vatList(0), vatList(1), vatList(2), vatList(3))
        End If
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set once Dispose has run, so any later Dispose call does nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

            ' mCC is Shared, so disposing any instance closes the component for every caller until
            ' Start runs again.
            If mCC IsNot Nothing Then
                mCC.Close()
                mCC = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
