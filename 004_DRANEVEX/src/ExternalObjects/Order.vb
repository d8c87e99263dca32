' Plain property bags for an order coming from outside: Command wraps an Order with three Boolean
' flags.
Imports System.Collections.Generic

Namespace ExternalObjects
Public Class Command
    Property DoNotClose As Boolean
    Property CreateCustomer As Boolean
    Property UpdateCustomer As Boolean
    Property Order As Order
End Class
Public Class Order
    Property Customer As Customer
    Property Employee As Employee
    Property Department As Department
    Property Project As Project

    ''' <summary>
    ''' Nullable, so an unset date stays Nothing rather than a default date.
    ''' </summary>
    Property OrderDate As Date?
    Property DeliveryDate As Date?
    Property InvoiceDate As Date?
    Property Info As String
    Property Reference As String
    Property YourRef As String
    Property DeliveryInfo As DeliveryInfo
    Property OrderLines As List(Of OrderLine)
    Property NetInvoiceFee As Decimal?
    Property ExternalRef As String
End Class

End Namespace
