' Pairs an invoice id with the amount being reminded for it, and sorts items by the due date of
' the invoice's first order. The invoice itself is loaded only when first read.
<PELLANOR.ALTALIOClass("Invoice.InvoiceNo,Amount", "Invoice.FirstOrder.DueDate", "Faktura", "Fakturaer")>
Public Class LogReminderInvoice
	Implements IComparable(Of LogReminderInvoice)

	''' <summary>
	''' Stays Nothing until Invoice is first read, then is cached for later reads and
	''' comparisons.
	''' </summary>
	Private mInvoice As Invoice

#Region "Properties Database"
	Private mInvoiceId As Integer
#End Region
#Region "Readonly properties from mInvoice"
#End Region
#Region "Writable properties to mInvoice"
#End Region
#Region "Properties New"
	Private mAmount As Decimal
#End Region

	Public Sub New(invoiceId As Integer, amount As Decimal)
		mInvoiceId = invoiceId
		mAmount = amount
	End Sub

	Public ReadOnly Property InvoiceId As Integer
		Get
			Return mInvoiceId
		End Get
	End Property

	<PELLANOR.ALTALIOAttribute(CType(0, PELLANOR.PropertyType), Width:=70S, DisplayName:="Purrebeløp")>
	Public ReadOnly Property Amount As Decimal
		Get
			Return mAmount
		End Get
	End Property

	<PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Lookup, Width:=100S, DisplayName:="Faktura")>
	Public ReadOnly Property Invoice As DRANEVEX.Invoice
		Get
			If mInvoice Is Nothing Then
				mInvoice = New DRANEVEX.Invoice(mInvoiceId)
			End If
			Return mInvoice
		End Get
	End Property
	Public Function CompareTo(ByVal other As LogReminderInvoice) As Integer _
		Implements IComparable(Of LogReminderInvoice).CompareTo
		' Negative when this due date is earlier, so an ascending sort lists the oldest due
		' invoice first.
		Return Date.Compare(Invoice.FirstOrder.DueDate.Value, other.Invoice.FirstOrder.DueDate.Value)
	End Function
End Class
