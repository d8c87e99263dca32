' Plain data classes with no logic or validation: a PostPayment ties one Payment to an order and
' to the employee who posts it, and the Payment carries the amount, type, optional extras and card
' details.
Namespace WaiterApp.Models
Public Class Payment
    Public Property Id As Integer?
    Public Property PaymentType As Integer
    Public Property Amount As Decimal
    ''' <summary>
    ''' Tip and Surcharge are nullable, so a missing value stays distinct from zero.
    ''' </summary>
    Public Property Tip As Decimal?
    Public Property Surcharge As Decimal?
    Public Property Reference As String
    Public Property Receipt As String
    Public Property ExternalRef As String
    Public Property Aid As String
    Public Property Brand As String
End Class

Public Class PostPayment
    Public Property OrderId As Integer
    Public Property EmployeeId As Integer
    Public Property Payment As Payment
End Class
End Namespace
