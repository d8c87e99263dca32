' Bundles a private copy of one invoice's orders with its delivery data (address, subject, message
' and an optional PDF). It derives the sending method from the first order's customer: EHF if that
' customer is flagged for it, otherwise paper when Email is empty, otherwise e-mail. Accepted is a
' plain flag for whoever reviews the invoice.
Imports System.Drawing.Printing
Imports PELLANOR.Helpers

Public Class InvoiceToVerity

    Private mOrders As List(Of Order)
    Private mAccepted As Boolean

#Region "Properties"

    ''' <summary>
    ''' Leaves Email unset, so unless the customer uses EHF this invoice counts as paper.
    ''' </summary>
    Public Sub New(orders As List(Of Order), message As String)
        MyBase.New()

        ' A shallow copy: later changes to the caller's list don't affect it, but the Order
        ' objects are shared; an empty list makes every mOrders(0) lookup below throw.
        mOrders = New List(Of Order)(orders)
        Me.Message = message
    End Sub

    Public Sub New(orders As List(Of Order), email As String, subject As String, message As String, PDF As C1.C1Pdf.C1PdfDocument)
        MyBase.New()

        mOrders = New List(Of Order)(orders)
        Me.Email = email
        Me.Subject = subject
        Me.Message = message
        Me.PDF = PDF
    End Sub

    Public ReadOnly Property SendByPaper As Boolean
        Get
            ' EHF is tested first, so an EHF customer that also has an Email still gives False.
            If mOrders(0).GetCustomer.EHFInvoice Then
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
            If mOrders(0).GetCustomer.EHFInvoice Then
                Return "EHF"
            ElseIf String.IsNullOrEmpty(Me.Email) Then
                Return "Papir"
            Else
                Return "E-post"
            End If
        End Get
    End Property

    Public ReadOnly Property SendByDetails As String
        Get
            If mOrders(0).GetCustomer.EHFInvoice Then
                Return "EHF til " & mOrders(0).GetCustomer.CompanyNoOnlyDigits
            ElseIf String.IsNullOrEmpty(Me.Email) Then
                Return "Papir"
            Else
                ' Shows the customer's InvoiceEmail, which may differ from the Email stored here.
                Return "E-post til " & mOrders(0).GetCustomer.InvoiceEmail
            End If
        End Get
    End Property

    Public ReadOnly Property HasMessage As Boolean
        Get
            ' VB string comparison treats Nothing as empty, so an unset Message gives False.
            If Me.Message <> String.Empty Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property [Email] As String
    Public Property [Subject] As String
    Public Property [Message] As String
    Public Property [PDF] As C1.C1Pdf.C1PdfDocument

    Public ReadOnly Property InvoiceNo As Integer
        Get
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

    Public Property Accepted() As Boolean
        Get
            Return mAccepted
        End Get
        Set(Value As Boolean)
            mAccepted = Value
        End Set
    End Property

#End Region

End Class
