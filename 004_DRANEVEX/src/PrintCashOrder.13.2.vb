Imports System.Drawing.Printing
Imports PELLANOR

Partial Public Class PrintCashOrder

    ''' <summary>
    ''' Resets all paging state, so printing the same document again starts at page one and the
    ''' first section instead of where the last run stopped.
    ''' </summary>
    Private Sub mPrintDocument_BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint

        'Reset page count when the printing starts
        mPageCount = 0

        'Initial section when the printing starts
        mCurrentSection = 0

        'Set current line to 0 if print begins at top of the page
        mCurrentLine = 0

        'Reset current position when the printing starts
        mCurrentPos = 0

        'Reset current position counter when the printing starts
        mCurrentPosCounter = 0

        'Reset widest amount size
        mWidestAmount = 0
    End Sub

    ''' <summary>
    ''' Holds the values printed for one order line.
    ''' </summary>
    Private Class OrderLinePrintInfo
        Public Article As Article
        Public Count As Decimal
        Public Price As Decimal
        Public Description As String
        Public Discount As Decimal
        Public Amount As Decimal
        Public Info As String
        Public SerialNumbers As SmartList(Of SerialNumber)
        Public Offer As Boolean
        Public Vat As Decimal
        Public OlId As Integer

        ''' <summary>
        ''' The SerialNumbers list is kept by reference, not copied.
        ''' </summary>
        Public Sub New(Article As Article, Count As Decimal, Price As Decimal, Description As String, Discount As Decimal, Amount As Decimal, Info As String, SerialNumbers As SmartList(Of SerialNumber), Offer As Boolean, vat As Decimal, olId As Integer)
            Me.Article = Article
            Me.Count = Count
            Me.Price = Price
            Me.Description = Description
            Me.Discount = Discount
            Me.Amount = Amount
            Me.Info = Info
            Me.SerialNumbers = SerialNumbers
            Me.Offer = Offer
            Me.Vat = vat
            Me.OlId = olId
        End Sub

    End Class

End Class
