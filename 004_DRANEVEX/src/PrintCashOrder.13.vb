' Holds data for a check step before invoices are sent. Each InvoiceToVerity keeps its own copy of
' the order list and reads the customer, invoice number and delivery channel from the first order.
' The delivery channel also depends on the Email set at construction and on the all-lines-hidden
' flag. InvoiceToVerifyEventArgs passes a list of these entries and a copy count to event
' handlers. OrderLinePrintInfo only stores one printed order line's values.
Imports PELLANOR
Imports C1.C1Pdf
Imports Economic.Api.Entities

Partial Public Class PrintCashOrder

    Partial Private Class OrderLinePrintInfo
        ''' <summary>
        ''' Stores each argument as given, with no validation or copying, so SerialNumbers refers to
        ''' the caller's list.
        ''' </summary>
        Public Sub New(Article As Article, Count As Decimal, Price As Decimal, Description As String, Discount As Decimal, Amount As Decimal, Info As String, SerialNumbers As SmartList(Of SerialNumber), Offer As Boolean, Vat As Decimal, olId As Integer)
            Me.Article = Article
            Me.Count = Count
            Me.Price = Price
            Me.Description = Description
            Me.Discount = Discount
            Me.Amount = Amount
            Me.Info = Info
            Me.SerialNumbers = SerialNumbers
            Me.Offer = Offer
            Me.Vat = Vat
            Me.OlId = olId
        End Sub
    End Class

End Class

Public Class InvoiceToVerity
    'Holds orders to verity when printing for sending
    Private mOrders As List(Of Order)
    'Is set to true when invoice is confirmed by sales person (order verified) and it can be sent.
    Private mAccepted As Boolean
    ''' <summary>
    ''' Only the third constructor sets this, so entries built by the other two constructors are
    ''' never treated as comment-only.
    ''' </summary>
    Private mAllLinesHidden As Boolean
    Public Sub New(orders As List(Of Order), message As String)
        ' Copying the list means later adds or removes on the caller's list do not change this
        ' entry, but the Order objects themselves are shared. Every property that reads mOrders(0)
        ' needs at least one order, or indexing throws.
        mOrders = New List(Of Order)(orders)
        Me.Message = message
    End Sub
    Public Sub New(orders As List(Of Order), email As String, subject As String, message As String, PDF As C1PdfDocument)
        mOrders = New List(Of Order)(orders)
        Me.Email = email
        Me.Subject = subject
        Me.Message = message
        Me.PDF = PDF
    End Sub
    Public Sub New(orders As List(Of Order), message As String, pdf As C1PdfDocument, allLinesHidden As Boolean)
        mOrders = New List(Of Order)(orders)
        Me.Message = message
        Me.PDF = pdf
        mAllLinesHidden = allLinesHidden
    End Sub

    ''' <summary>
    ''' The rule order here matches SendBy and SendByDetails and must stay in step with them. Paper
    ''' is chosen only when the entry is not comment-only, DirectDebit is 0 or less, EHFInvoice is
    ''' False and Email is empty. For example, DirectDebit 0, EHFInvoice False and Email Nothing
    ''' gives True.
    ''' </summary>
    Public ReadOnly Property SendByPaper As Boolean
        Get
            If mAllLinesHidden Then
                Return False
            ElseIf mOrders(0).GetCustomer.DirectDebit > 0 Then
                Return False
            ElseIf mOrders(0).GetCustomer.EHFInvoice Then
                Return False
            ElseIf String.IsNullOrEmpty(Me.Email) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property SendBy As String
        Get
            If mAllLinesHidden Then
                Return "Sendes ikke (kun kommentarlinjer)"
            ElseIf mOrders(0).GetCustomer.DirectDebit > 0 Then
                Return "Sendes ikke (Avtalegiro)"
            ElseIf mOrders(0).GetCustomer.EHFInvoice Then
                Return "EHF"
            ElseIf String.IsNullOrEmpty(Me.Email) Then
                Return "Papir"
            Else
                Return "E-post"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same branches as SendBy. The shown e-mail address comes from the customer's
    ''' InvoiceEmail, while the branch is chosen by this entry's Email property.
    ''' </summary>
    Public ReadOnly Property SendByDetails As String
        Get
            If mAllLinesHidden Then
                Return "Sendes ikke (kun kommentarlinjer)"
            ElseIf mOrders(0).GetCustomer.DirectDebit > 0 Then
                Return "Sendes ikke (Avtalegiro)"
            ElseIf mOrders(0).GetCustomer.EHFInvoice Then
                Return "EHF til " + mOrders(0).GetCustomer.CompanyNoOnlyDigits
            ElseIf String.IsNullOrEmpty(Me.Email) Then
                Return "Papir"
            Else
                Return "E-post til " + mOrders(0).GetCustomer.InvoiceEmail
            End If
        End Get
    End Property
    Public ReadOnly Property HasMessage As Boolean
        Get
            ' In Visual Basic, a string compared to String.Empty with = counts Nothing as empty,
            ' so a Nothing message also gives False.
            If Message = String.Empty Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public Property Email As String
    Public Property Subject As String
    Public Property Message As String
    Public Property PDF As C1PdfDocument
    Public ReadOnly Property InvoiceNo As Integer
        Get
            ' Taken from the first order only, so grouped orders are expected to share one invoice
            ' number.
            Return mOrders(0).InvoiceNo
        End Get
    End Property
    Public ReadOnly Property CustomerName As String
        Get
            Return mOrders(0).GetCustomer.Name
        End Get
    End Property
    Public ReadOnly Property Orders As List(Of Order)
        Get
            Return mOrders
        End Get
    End Property

    ''' <summary>
    ''' Starts False. Only code that sets it after checking marks the invoice as ready to send.
    ''' </summary>
    Public Property Accepted As Boolean
        Get
            Return mAccepted
        End Get
        Set(value As Boolean)
            mAccepted = value
        End Set
    End Property
End Class
Public Class InvoiceToVerifyEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' The list is stored as a reference, so handlers that change Accepted on its entries change
    ''' the same objects the caller holds.
    ''' </summary>
    Public Sub New(ByRef InvoicesToVerify As List(Of InvoiceToVerity), Copies As Integer)
        Me.InvoicesToVerify = InvoicesToVerify
        Me.Copies = Copies
    End Sub
    Public Property InvoicesToVerify As List(Of InvoiceToVerity)
    Public Property Copies As Integer
End Class
