' Wraps one shared connection to a receipt control unit and records in a SQL table which receipt
' number each order was given. Start must succeed before Print does anything: it validates the
' company number and PosId, opens the unit and keeps both values in shared fields. Print then
' sends a sales, copy or proforma receipt built from the order's VAT lines and return lines,
' formatted with the shared comma-decimal format. Sales reserves the next receipt number in the
' table before sending, and SalesCopy reads that row back so a copy is allowed only once and only
' from the same unit.
Imports System.Data.SqlClient
Public Class CleanCash
    Implements IDisposable
    ''' <summary>
    ''' Shared by every caller and every instance; Nothing means Start has not succeeded or Close
    ''' has run.
    ''' </summary>
    Private Shared mCC As CleanCash_1_1.Communication
    Private Shared mNumFormat As New System.Globalization.NumberFormatInfo
    Private Shared mCompanyNo As String
    Private Shared mPosId As String

    ''' <summary>
    ''' Fixes the amount format so "0.00" yields a comma decimal, e.g. 1234.5 becomes "1234,50",
    ''' whatever the machine culture is.
    ''' </summary>
    Shared Sub New()
        mNumFormat.NumberDecimalDigits = 2
        mNumFormat.NumberDecimalSeparator = ","
    End Sub

    ''' <summary>
    ''' Close runs first, so a failed validation or open leaves no unit open. The Start arguments
    ''' must not be Nothing, since their Length is read.
    ''' </summary>
    Public Shared Function Start(connectionString As String, CompanyNo As String, PosId As String) As OperationResult

        Close()

        ' The length must be exactly 10; PosId may be 0 to 6 characters.
        If CompanyNo.Length <> 10 Then
            Return New OperationResult(OperationResult.ResultEnum.Failed, "Org.Nr må være 10 siffer")
        End If
        If PosId.Length > 6 Then
            Return New OperationResult(OperationResult.ResultEnum.Failed, "PosId kan være maks 6 tegn")
        End If
        ' A failure to even construct the communication object is reported as NotInstalled rather
        ' than Failed.
        Try
            mCC = New CleanCash_1_1.Communication()
        Catch ex As Exception
            Return New OperationResult(OperationResult.ResultEnum.NotInstalled, String.Empty)
        End Try


        ' On a failed open the object is closed and cleared so IsDefined stays False, and the
        ' result code's text becomes the message.
        Dim retValue = mCC.Open(connectionString)
        If retValue <> CleanCash_1_1.CommunicationResult.RESULT_OK Then
            mCC.Close()
            mCC = Nothing
            Return New OperationResult(OperationResult.ResultEnum.Failed, retValue.ToString())
        End If
        mCompanyNo = CompanyNo
        mPosId = PosId

        Return New OperationResult(OperationResult.ResultEnum.OK, String.Empty)

    End Function

    Public Shared Sub Close()
        If mCC Is Nothing Then Return
        ' If the unit refuses to close, mCC is kept and IsDefined still returns True.
        If mCC.Close <> CleanCash_1_1.CommunicationResult.RESULT_OK Then Return
        mCC = Nothing
    End Sub

    Public Shared Function IsDefined() As Boolean
        Return Not mCC Is Nothing
    End Function
    ''' <summary>
    ''' Shows a status dialog while the unit is queried and unloads it in Finally on every path.
    ''' Both the call result and the unit's last status must be OK, and any exception counts as not
    ''' operational.
    ''' </summary>
    Public Shared Function IsOperational() As Boolean
        If Not IsDefined() Then Return False

        Dim statusDialog = PELLANOR.StatusDialog.GetStatusDialog("Sjekker CleanCash enheten...", Nothing)
        Try
            ' The second argument is PosId followed by the company number, the same combined id
            ' that every receipt sends and the table stores.
            Dim retValue = mCC.CheckStatusEx(mCompanyNo, mPosId & mCompanyNo)
            If retValue <> CleanCash_1_1.CommunicationResult.RESULT_OK Then Return False
            If mCC.LastUnitStatus <> CleanCash_1_1.CommunicationStatus.STATUS_OK Then Return False
            Return True
        Catch ex As Exception
            Return False
        Finally
            statusDialog.unload()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Turns the unit's last status into display text; warning and error states append the unit's
    ''' code list, and an unmatched value falls through to the unknown text.
    ''' </summary>
    Public Shared ReadOnly Property LastUnitStatus As String
        Get
            If Not IsDefined() Then Return "CleanCash er ikke installert"

            Select Case mCC.LastUnitStatus
                Case CleanCash_1_1.CommunicationStatus.STATUS_OK
                    Return "OK"
                Case CleanCash_1_1.CommunicationStatus.STATUS_UNKNOWN
                    Return "Ukjent status"
                Case CleanCash_1_1.CommunicationStatus.STATUS_WARNING
                    Return "Advarsel (" & mCC.LastUnitStatusCodeList & ")"
                Case CleanCash_1_1.CommunicationStatus.STATUS_PROTOCOL_ERROR
                    Return "Protokoll error (" & mCC.LastUnitStatusCodeList & ")"
                Case CleanCash_1_1.CommunicationStatus.STATUS_ERROR
                    Return "Error (" & mCC.LastUnitStatusCodeList & ")"
                Case CleanCash_1_1.CommunicationStatus.STATUS_FATAL_ERROR
                    Return "Fatal Error (" & mCC.LastUnitStatusCodeList & ")"
                Case CleanCash_1_1.CommunicationStatus.STATUS_BUSY
                    Return "Opptatt (" & mCC.LastUnitStatusCodeList & ")"

            End Select
            Return "Ukjent status"

        End Get
    End Property
    Public Shared ReadOnly Property LastUnitStatusCodeList As String
        Get
            If Not IsDefined() Then Return String.Empty

            Return mCC.LastUnitStatusCodeList
        End Get
    End Property
    ''' <summary>
    ''' Returns NotInstalled when Start has not succeeded, otherwise hands off to the method for the
    ''' receipt type.
    ''' </summary>
    Public Shared Function Print(order As Order, receiptType As ReceiptType) As OperationResult


        If Not IsDefined() Then Return New OperationResult(OperationResult.ResultEnum.NotInstalled, String.Empty)

        Select Case receiptType
            Case DRANEVEX.CleanCash.ReceiptType.Sales
                Return Sales(order)
            Case CleanCash.ReceiptType.Proforma
                Return Proforma(order)
            Case CleanCash.ReceiptType.Copy
                Return SalesCopy(order)


        End Select
        Return New OperationResult(OperationResult.ResultEnum.Failed, "Illegal receiptType")

    End Function

    ''' <summary>
    ''' Builds the VAT strings and return total, reserves a receipt number in the table, sends the
    ''' receipt, then stores the control code.
    ''' </summary>
    Private Shared Function Sales(order As Order) As OperationResult
        Dim vat As New List(Of String)
        Dim returnsAmount As Decimal

        ' Each VAT spec above 0 percent becomes "percent;vat", e.g. 25 and 50 give "25,00;50,00".
        ' Zero-rate specs are skipped, and only the first four strings are sent.
        For Each vatspec In order.VatSpecification
            If vatspec.Percentage > 0 Then
                vat.Add(vatspec.Percentage.ToString("0.00", mNumFormat) & ";" & vatspec.Vat.ToString("0.00", mNumFormat))
            End If
        Next

        ' The unit call takes exactly four VAT strings, so a single rate is padded with three
        ' "0,00;0,00".
        While vat.Count < 4
            vat.Add("0,00;0,00")
        End While

        ' Sums Amount over lines with a negative Count, leaving out Protected lines. The total is
        ' sent with its sign flipped, so lines summing to -100 are sent as "100,00".
        For Each ol In order.OrderLines
            If ol.Count < 0 AndAlso Not ol.Protected Then
                returnsAmount += ol.Amount
            End If
        Next

        Using sqlConn As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Inserts a row only if the order has none, numbering it one above the highest
            ' ReceiptId for this UnitId and PosId (1 when none exist). OUTPUT returns the new
            ' number, and a blocked insert returns no row.
            Dim sqlComm As New SqlCommand("Insert into CleanCash (OrderId, ReceiptId, PosId, UnitId) " &
                                          "output inserted.ReceiptId " &
                                          "select @OrderId, (select isnull(max(ReceiptId),0)+1 from CleanCash where UnitId=@UnitId and PosId=@PosId), @PosId, @UnitId " &
                                          "where not exists (select 1 from CleanCash where OrderId=@OrderId)", sqlConn)
            sqlComm.Parameters.AddWithValue("OrderId", order.ID)
            sqlComm.Parameters.AddWithValue("PosId", mPosId & mCompanyNo)
            sqlComm.Parameters.AddWithValue("UnitId", mCC.UnitId)
            sqlConn.Open()

            Dim tran = sqlConn.BeginTransaction()
            sqlComm.Transaction = tran

            ' With no row ExecuteScalar yields Nothing, which CInt turns into 0, so an already
            ' numbered order is reported as PrintedBefore.
            Dim receiptId = CInt(sqlComm.ExecuteScalar())
            If receiptId = 0 Then
                Return New OperationResult(CleanCash.OperationResult.ResultEnum.PrintedBefore, String.Empty)
            End If

            ' A missing InvoiceDate falls back to now, formatted as year to minute. The receipt
            ' number comes from the insert, and 0 is the kind argument here, where the copy path
            ' passes 1 and the proforma path 3.
            Dim retValue As CleanCash_1_1.CommunicationResult = mCC.SendReceiptEx(mCompanyNo, mPosId & mCompanyNo, order.InvoiceDate.GetValueOrDefault(Date.Now).ToString("yyyyMMddHHmm"),
                                                                  receiptId.ToString(), 0, order.Amount.ToString("0.00", mNumFormat), (-returnsAmount).ToString("0.00", mNumFormat), vat(0), vat(1), vat(2), vat(3))
            ' The reserved number is committed only after the unit accepts the receipt. On failure
            ' the rollback removes the row, so the next attempt gets the same number again.
            If retValue = CleanCash_1_1.CommunicationResult.RESULT_OK Then
                Dim result As New OperationResult(CleanCash.OperationResult.ResultEnum.OK, mCC.UnitId, mCC.LastControlCode, receiptId, mCC.posId)

                tran.Commit()
                ' After the commit the same command is reused without a transaction to store the
                ' control code. The OrderId and UnitId parameters are still bound from the insert.
                sqlComm.Parameters.AddWithValue("ControlCode", result.ControlCode)
                sqlComm.CommandText = "Update CleanCash set UnitId=@UnitId, ControlCode=@ControlCode where OrderId=@OrderId"
                sqlComm.Transaction = Nothing
                sqlComm.ExecuteNonQuery()
                Return result
            Else
                tran.Rollback()
                Return New OperationResult(CleanCash.OperationResult.ResultEnum.Failed, retValue.ToString())
            End If
        End Using

    End Function
    ''' <summary>
    ''' Sums return lines like Sales but without the Protected check. It needs the row that Sales
    ''' wrote and sends the stored receipt number with kind 1.
    ''' </summary>
    Private Shared Function SalesCopy(order As Order) As OperationResult
        Dim vat As New List(Of String)
        Dim returnsAmount As Decimal
        For Each vatspec In order.VatSpecification
            If vatspec.Percentage > 0 Then
                vat.Add(vatspec.Percentage.ToString("0.00", mNumFormat) & ";" & vatspec.Vat.ToString("0.00", mNumFormat))
            End If
        Next

        While vat.Count < 4
            vat.Add("0,00;0,00")
        End While

        For Each ol In order.OrderLines
            If ol.Count < 0 Then
                returnsAmount += ol.Amount
            End If
        Next


        Using conn As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim comm As New SqlCommand("Select ReceiptId, PosId, UnitId, CopyPrinted from CleanCash where OrderId=@OrderId", conn)
            comm.Parameters.AddWithValue("OrderId", order.ID)
            conn.Open()
            Dim rdr = comm.ExecuteReader()
            ' No row means the order never got a sales receipt. A set CopyPrinted flag means the
            ' one allowed copy is already used.
            If rdr.Read Then
                If rdr.GetBoolean(3) Then
                    rdr.Close()
                    Return New OperationResult(OperationResult.ResultEnum.PrintedBefore, "Printed before")
                Else
                    Dim unitId As String = rdr.GetString(2)
                    Dim posId As String = rdr.GetString(1)
                    Dim receiptId As Int32 = rdr.GetInt32(0)
                    rdr.Close()
                    ' The copy must come from the same unit and the same combined PosId that
                    ' issued the original, and the message names the stored PosId.
                    If mCC.UnitId <> unitId Then Return New OperationResult(OperationResult.ResultEnum.Failed, "Cannot print copy from this machine. Must print copy from " & posId)
                    If mCC.posId <> posId Then Return New OperationResult(OperationResult.ResultEnum.Failed, "Cannot print copy from this machine. Must print copy from " & posId)

                    Dim retValue As CleanCash_1_1.CommunicationResult = mCC.SendReceiptEx(mCompanyNo, mPosId & mCompanyNo, order.InvoiceDate.GetValueOrDefault(Date.Now).ToString("yyyyMMddHHmm"),
                                                                                          receiptId.ToString(), 1, order.Amount.ToString("0.00", mNumFormat), (-returnsAmount).ToString("0.00", mNumFormat), vat(0), vat(1), vat(2), vat(3))
                    If retValue <> CleanCash_1_1.CommunicationResult.RESULT_OK Then
                        Return New OperationResult(OperationResult.ResultEnum.Failed, retValue.ToString())
                    End If
                    ' The flag is set only after the unit accepts the copy, so a failed send can
                    ' be retried.
                    comm.CommandText = "Update CleanCash set CopyPrinted=1 where OrderId=@OrderId"
                    comm.ExecuteNonQuery()
                    Return New OperationResult(OperationResult.ResultEnum.OK, mCC.UnitId, mCC.LastControlCode, receiptId, mCC.posId)
                End If
            Else
                rdr.Close()
                Return New OperationResult(OperationResult.ResultEnum.Failed, "Not printed before")
            End If

        End Using
    End Function
    ''' <summary>
    ''' Sends kind 3 with the order ID in place of a receipt number and writes nothing to the table,
    ''' so it can be repeated for the same order.
    ''' </summary>
    Private Shared Function Proforma(order As Order) As OperationResult
        Dim vat As New List(Of String)
        For Each vatspec In order.VatSpecification
            If vatspec.Percentage > 0 Then
                vat.Add(vatspec.Percentage.ToString("0.00", mNumFormat) & ";" & vatspec.Vat.ToString("0.00", mNumFormat))
            End If
        Next

        While vat.Count < 4
            vat.Add("0,00;0,00")
        End While

        Dim returnsAmount As Decimal
        For Each ol In order.OrderLines
            If ol.Count < 0 Then
                returnsAmount += ol.Amount
            End If
        Next


        Dim retValue As CleanCash_1_1.CommunicationResult = mCC.SendReceiptEx(mCompanyNo, mPosId & mCompanyNo, order.InvoiceDate.GetValueOrDefault(Date.Now).ToString("yyyyMMddHHmm"),
                                                                              order.ID, 3, order.Amount.ToString("0.00", mNumFormat), (-returnsAmount).ToString("0.00", mNumFormat), vat(0), vat(1), vat(2), vat(3))
        If retValue = CleanCash_1_1.CommunicationResult.RESULT_OK Then
            Return New OperationResult(OperationResult.ResultEnum.OK, mCC.UnitId, mCC.LastControlCode, order.ID(), mCC.posId)
        Else
            Return New OperationResult(OperationResult.ResultEnum.Failed, retValue.ToString())
        End If

    End Function


    Public Enum ReceiptType
        Sales
        Copy
        Proforma
    End Enum

    ''' <summary>
    ''' Carries either the unit data of a sent receipt or a message. The fields the chosen
    ''' constructor doesn't set stay Nothing or 0.
    ''' </summary>
    Public Class OperationResult
        Private _Result As ResultEnum
        Private _UnitId As String
        Private _PosId As String

        Private _ControlCode As String
        Private _ReceiptId As Integer
        Private _Message As String

        Public Sub New(result As ResultEnum, unitId As String, controlCode As String, receiptId As Integer, posId As String)
            _Result = result
            _UnitId = unitId
            _ControlCode = controlCode
            _ReceiptId = receiptId
            _PosId = posId
        End Sub

        Public Sub New(result As ResultEnum, message As String)
            _Result = result
            _Message = message
        End Sub

        ReadOnly Property Result As ResultEnum
            Get
                Return _Result
            End Get
        End Property
        ReadOnly Property UnitId As String
            Get
                Return _UnitId
            End Get
        End Property
        ReadOnly Property PosId As String
            Get
                Return _PosId
            End Get
        End Property

        ReadOnly Property ControlCode As String
            Get
                Return _ControlCode
            End Get
        End Property
        ReadOnly Property ReceiptId As Integer
            Get
                Return _ReceiptId
            End Get
        End Property
        ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Public Enum ResultEnum
            OK
            PrintedBefore
            Failed
            NotInstalled
        End Enum
    End Class

#Region "IDisposable Support"
    ''' <summary>
    ''' Per-instance flag, although the connection it guards is shared by the class.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes and clears the shared connection, so disposing any one instance ends it for every
        ' caller until Start runs again.
        If Not Me.disposedValue Then
            If mCC IsNot Nothing Then
                mCC.Close()
                mCC = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
