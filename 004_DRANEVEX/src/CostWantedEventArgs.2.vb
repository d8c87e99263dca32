''' <summary>
''' Pairs an article with a decimal cost price that a handler can read or set.
''' </summary>
Public Class CostWantedEventArgs
    Private mPrice As Decimal

    Public Property Price() As Decimal
        Get
            Return Me.mPrice
        End Get
        Set(value As Decimal)
            Me.mPrice = value
        End Set
    End Property


    Public Property Article As Article
End Class
