''' <summary>
''' Checks whether a credit note has already been spent. It looks first for a cash payment on an
''' order and then for a deposit payment, and leaves a Norwegian explanation in Message.
''' </summary>
Public Class CreditNote
    Public Shared Function IsUsed(ByVal CreditNoteID As Integer) As Boolean
        Dim CashPayment As New CashPayment
        If CashPayment.Fetch("CreditNoteID=" & CreditNoteID) Then
            Dim o As String = String.Empty
            ' Order types not listed leave the type word empty in the message.
            Select Case CashPayment.Order.OrderType
                Case OrderType.None
                    o = "parkert"
                Case OrderType.Cash
                    o = "kontant"
                Case OrderType.Credit
                    o = "kreditt"
                Case OrderType.Webshop
                    o = "Webshop"
            End Select
            Message = "Tilgodelappen er allerede brukt som betaling på " & o & " ordre nr. " & CashPayment.Order.ID
            Return True
        Else
            Dim DepositPayment As New DepositPayment
            If DepositPayment.Fetch("IntRef=" & CreditNoteID) Then
                Message = "Tilgodelappen er allerede brukt som betaling på innbetaling den " & DepositPayment.Deposit.DepositDate.ToShortDateString
                Return True
            Else
                Message = String.Empty
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Shared by all callers and overwritten by each IsUsed call, so it must be read right after
    ''' the call.
    ''' </summary>
    Public Shared Message As String
End Class
