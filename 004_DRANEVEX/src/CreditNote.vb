' Checks whether a credit note has already been spent, first among cash payments and then among
' deposit payments, and leaves an explanation for the user in the shared Message field.
Public Class CreditNote
    Public Shared Message As String
    Public Shared Function IsUsed(ByVal CreditNoteID As Integer) As Boolean
        Dim cp As New CashPayment
        Dim dp As DepositPayment
        If cp.Fetch("CreditNoteID=" & CreditNoteID) Then

            Dim s As String = String.Empty
            ' Order types not listed here leave the word empty in the message.
            Select Case cp.Order.OrderType
                Case OrderType.None
                    s = "parkert"

                Case OrderType.Cash
                    s = "kontant"
                Case OrderType.Credit
                    s = "kreditt"
                Case OrderType.Webshop
                    s = "Webshop"
            End Select
            Message = "Tilgodelappen er allerede brukt som betaling på " & s & " ordre nr. " & cp.Order.ID
            Return True
        Else
            dp = New DepositPayment
            If dp.Fetch("IntRef=" & CreditNoteID) Then
                Message = "Tilgodelappen er allerede brukt som betaling på innbetaling den " & dp.Deposit.DepositDate.ToShortDateString
                Return True
            Else
                ' Message is shared, so it holds the result of the latest call and is reset to
                ' empty when the note is unused.
                Message = String.Empty
                Return False
            End If
        End If

    End Function
End Class
