''' <summary>
''' Event data that carries a list of invoices awaiting verification together with a number of
''' copies. The constructor stores the caller's list object itself, not a copy, so handlers that
''' change its contents affect the raiser's list.
''' </summary>
Public Class InvoiceToVerifyEventArgs
    Inherits EventArgs

#Region "Properties"

    Public Property InvoicesToVerify As List(Of InvoiceToVerity)
        Get
            Return _InvoicesToVerify
        End Get
        Set(value As List(Of InvoiceToVerity))
            _InvoicesToVerify = value
        End Set
    End Property
    Private _InvoicesToVerify As List(Of InvoiceToVerity)

    Public Property Copies As Integer
        Get
            Return _Copies
        End Get
        Set(value As Integer)
            _Copies = value
        End Set
    End Property
    Private _Copies As Integer

#End Region

#Region "Methods"

    Public Sub New(ByRef InvoicesToVerify As List(Of InvoiceToVerity), ByVal Copies As Integer)
        MyBase.New()

        Me.InvoicesToVerify = InvoicesToVerify
        Me.Copies = Copies
    End Sub

#End Region

End Class
