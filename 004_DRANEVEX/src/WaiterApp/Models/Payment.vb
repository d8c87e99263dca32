' Plain data holders for payments: Payment holds one payment's type, amount, optional tip and
' references. PostPayment pairs a Payment with an order id and an employee id.
Imports DRANEVEX.BusinessLogic


Namespace WaiterApp.Models
    Public Class Payment

        Public Property Id As Integer?
        Public Property PaymentType As Integer
        Public Property Amount As Decimal
        ''' <summary>
        ''' Nullable, so a payment can have no tip value.
        ''' </summary>
        Public Property Tip As Decimal?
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
