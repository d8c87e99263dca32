' Event data for a cost prompt: the handler sets Price for the Article concerned, with no checks.
Public Class CostWantedEventArgs
    Private mPrice As Decimal

    Public Property Price() As Decimal
        Get
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            mPrice = value
        End Set
    End Property

    Public Property Article As Article
End Class
