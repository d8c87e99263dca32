' One row of the Invoices table: an invoice number of a customer, whose orders (order type 2 with
' that invoice number) make up its amount, and whose payments stand in InvoicePayments. Reminders
' (LogReminderInvoice, PrintReminder) and payments at the till (Deposit) read it.
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("InvoiceNo", "InvoiceNo", "Faktura", "Fakturaer")>
Public Class Invoice
    Inherits ObjectBase

    Private mInvoiceNo As Integer
    Private mCustomerID As Integer
    Private mCustomer As Customer
    Private mOrders As SmartList(Of Order)
    Private mPayments As SmartList(Of InvoicePayment)

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 skips the query; an ID with no matching row leaves FetchMe returning False. Both
    ''' cases end in Init, so the caller gets an empty invoice instead of an exception.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "InvoiceID=" & ID, True) Then Init()
    End Sub

    <ALTALIOAttribute(PropertyType.Int, "", 70, "Fakturanr")>
    Public ReadOnly Property InvoiceNo As Integer
        Get
            Return mInvoiceNo
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            ' Built on first use from the stored CustomerID, and cached until the next fetch or
            ' clear. A missing customer id (0) still yields a Customer object, built with ID 0.
            If mCustomer Is Nothing Then mCustomer = New Customer(mCustomerID)
            Return mCustomer
        End Get
    End Property

    ''' <summary>
    ''' The invoiced orders (order type 2) carrying this invoice number.
    ''' </summary>
    Public ReadOnly Property Orders As SmartList(Of Order)
        Get
            ' The filter matches on the invoice number, not on the InvoiceID row key. The list is
            ' loaded once and reused until FetchMe or ClearMe sets mOrders back to Nothing.
            If mOrders Is Nothing Then mOrders = New SmartList(Of Order)("Ordertype=2 and InvoiceNo=" & mInvoiceNo)
            Return mOrders
        End Get
    End Property

    ''' <summary>
    ''' Customer, due date and KID of the invoice come from its first order; an empty order when the
    ''' invoice has none.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Object, "", 100, "Ordre")>
    Public ReadOnly Property FirstOrder As Order
        Get
            ' The empty Order is not cached, so each call on an invoice without orders returns a
            ' fresh object.
            If Orders.Count = 0 Then Return New Order
            Return Orders(0)
        End Get
    End Property

    Public ReadOnly Property Payments As SmartList(Of InvoicePayment)
        Get
            ' Payments are keyed by the InvoiceID row id (mID), whereas Orders are keyed by the
            ' invoice number.
            If mPayments Is Nothing Then mPayments = New SmartList(Of InvoicePayment)("InvoiceID=" & mID)
            Return mPayments
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 80, "Fakturabeløp")>
    Public ReadOnly Property OrdersAmount As Decimal
        Get
            ' Summed anew on every call over the cached Orders list. An invoice with no orders
            ' gives zero.
            Dim Result As Decimal = Decimal.Zero
            For Each o As Order In Orders
                Result += o.Amount
            Next
            Return Result
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 80, "Ubetalt")>
    Public ReadOnly Property UnpaidAmount As Decimal
        Get
            ' Starts from the order total and subtracts each payment. For example, orders of 1000
            ' and 250 with one payment of 400 give 850; overpayment gives a negative amount.
            Dim Result As Decimal = OrdersAmount
            For Each p As InvoicePayment In Payments
                Result -= p.Amount
            Next
            Return Result
        End Get
    End Property

    Protected Overrides Sub InitMe()
        ' Names the key column that the base class uses for this row type.
        mSqlId = "InvoiceID"
    End Sub

    Protected Overrides Sub ClearMe()
        ' Dropping the cached lists forces Customer, Orders and Payments to reload on their next
        ' use.
        mInvoiceNo = 0
        mCustomerID = 0
        mCustomer = Nothing
        mOrders = Nothing
        mPayments = Nothing
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader passed in, the method opens its own query. A caller that passes a reader
        ' gets the next row of that reader instead.
        If SqlReader Is Nothing Then
            Dim Sqlcmd As SqlCommand = SqlCon.CreateCommand
            Sqlcmd.CommandText = "Select InvoiceID, InvoiceNo, CustomerID from Invoices"
            If Filter <> String.Empty Then Sqlcmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = Sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Compared before mID is overwritten, so OnIdChanged fires only when a different row
            ' is loaded.
            Dim IDChanged As Boolean = mID <> SqlReader.GetInt32(0)
            mSqlId = "InvoiceID"
            mID = SqlReader.GetInt32(0)
            mInvoiceNo = ObjectBase.IsNull(SqlReader(1), 0)
            mCustomerID = ObjectBase.IsNull(SqlReader(2), 0)
            ' The caches belong to the previous row and are cleared so the lazy properties read
            ' the new one.
            mCustomer = Nothing
            mOrders = Nothing
            mPayments = Nothing
            ' With CloseReader False the reader stays open, letting the caller read further rows
            ' into other objects.
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.Exists)
            SetIsChanged(False)
            If IDChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed whatever CloseReader says.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' Invoices are only read here; saving or deleting throws.
        Throw New NotSupportedException("Invoice is read-only")
    End Sub

    Protected Overrides Sub DeleteMe()
        Throw New NotSupportedException("Invoice is read-only")
    End Sub

    Public Overrides Function ToString() As String
        ' The invoice number is the text shown for an invoice.
        Return CStr(mInvoiceNo)
    End Function
End Class

''' <summary>
''' One payment of an invoice (row of InvoicePayments): when, how, with which reference and how much.
''' </summary>
<ALTALIOClass("DateTime,PaymentType,Amount", "DateTime", "Innbetaling", "Innbetalinger")>
Public Class InvoicePayment
    Inherits ObjectBase

    Private mInvoiceID As Integer
    Private mDateTime As Date
    Private mPaymentType As InvoicePaymentType
    Private mReference As String
    Private mAmount As Decimal

    Public Sub New()
        Init()
    End Sub

    Public ReadOnly Property InvoiceID As Integer
        Get
            Return mInvoiceID
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Dato")>
    Public ReadOnly Property DateTime As Date
        Get
            Return mDateTime
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Type")>
    Public ReadOnly Property PaymentType As InvoicePaymentType
        Get
            Return mPaymentType
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Referanse")>
    Public ReadOnly Property Reference As String
        Get
            Return mReference
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 80, "Beløp")>
    Public ReadOnly Property Amount As Decimal
        Get
            Return mAmount
        End Get
    End Property

    Protected Overrides Sub InitMe()
        mSqlId = "InvoicePaymentID"
        ' Reference starts as an empty string rather than Nothing.
        mReference = String.Empty
    End Sub

    Protected Overrides Sub ClearMe()
        mInvoiceID = 0
        mDateTime = Nothing
        ' A cleared payment defaults to the Bank payment type.
        mPaymentType = InvoicePaymentType.Bank
        mReference = String.Empty
        mAmount = Decimal.Zero
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Sqlcmd As SqlCommand = SqlCon.CreateCommand
            Sqlcmd.CommandText = "Select InvoicePaymentID, InvoiceID, DateTime, PaymentType, Reference, Amount from InvoicePayments"
            If Filter <> String.Empty Then Sqlcmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mSqlId = "InvoicePaymentID"
            mID = SqlReader.GetInt32(0)
            mInvoiceID = ObjectBase.IsNull(SqlReader(1), 0)
            ' A null date in the row becomes Date.MinValue.
            mDateTime = ObjectBase.IsNull(SqlReader(2), Date.MinValue)
            ' A null payment type is read as 0 and cast to InvoicePaymentType.
            mPaymentType = CType(ObjectBase.IsNull(SqlReader(3), 0), InvoicePaymentType)
            mReference = ObjectBase.IsNull(SqlReader(4), String.Empty)
            mAmount = ObjectBase.IsNull(SqlReader(5), Decimal.Zero)
            ' As in Invoice.FetchMe, the reader is left open for further rows when CloseReader is
            ' False.
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.Exists)
            SetIsChanged(False)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' Payments are only read here; saving or deleting throws.
        Throw New NotSupportedException("InvoicePayment is read-only")
    End Sub

    Protected Overrides Sub DeleteMe()
        Throw New NotSupportedException("InvoicePayment is read-only")
    End Sub
End Class
