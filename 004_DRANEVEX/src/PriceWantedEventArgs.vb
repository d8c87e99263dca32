' Event data for a price prompt: the handler returns Price and the ExVat flag alongside the
' Article concerned, all plain read-write values with no checks.
Public Class PriceWantedEventArgs
    Private mPrice As Decimal
    Private mExVat As Boolean

    Public Property Price() As Decimal
        Get
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            mPrice = value
        End Set
    End Property

    Public Property ExVat() As Boolean
        Get
            Return mExVat
        End Get
        Set(ByVal value As Boolean)
            mExVat = value
        End Set
    End Property

    Public Property Article As Article

End Class
