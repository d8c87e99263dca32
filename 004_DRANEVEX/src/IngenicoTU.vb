' Holds the values passed with card-terminal events: text to show, receipts to print, input the
' terminal asks for, and the outcome of a transaction with its per-card totals. Every class here
' only carries values and calls nothing else.
Public Class ItuDisplayEventArgs
    Inherits EventArgs
    Public text As String
End Class

Public Class ItuPrintEventArgs
    Public Property CashierReceipt As Boolean
    Public Property Text As String
End Class

Public Class InputWantedEventArgs
    Inherits EventArgs
    Public Property Description As String
    Public Property Value As String
    Public Property ValueType As InputWantedValueType
End Class

Public Class ItuResultEventArgs
    Inherits EventArgs
    Public Property Success As Boolean
    Public Property AccumulatorUpdate As ITUFormAccumulatorUpdateEnum
    Public Property CardIssuer As Integer
    Public Property CardName As String
    Public Property Aid As String
    Public Property Extra As Decimal
    Public Property SurCharge As Decimal
    Public Property SignatureRequired As Boolean
    Public Property Amount As Decimal
    Public Property InternalReference As String
    Public Property ErrorMessage As String
    Public Property CustomerReceipt As String
    Public Property MerchantReceipt As String
    Public Property CardTotals As List(Of ItuCardTotal)
    Public Property OptionalData As String

    ''' <summary>
    ''' Builds a one-line text of the main outcome fields; receipts, card totals, references and the
    ''' other fields are left out.
    ''' </summary>
    Public Function GetSummary() As String
        Return String.Format("Success: {0}, CardName: {1}, Amount: {2}, Extra: {3}, ErrorMessage: {4}", Success, CardName, Amount, Extra, ErrorMessage)
    End Function
End Class

Public Class ItuCardTotal
    Public Property CardIssuer As Integer
    Public Property CardName As String
    Public Property TotalAmount As Decimal
End Class
