''' <summary>
''' Pairs an article with a decimal price and an ExVat flag stored beside it. Both are plain get/set
''' values, and nothing here converts the price based on the flag.
''' </summary>
Public Class PriceWantedEventArgs
    Private mPrice As Decimal

    Public Property Price() As Decimal
        Get
            Return Me.mPrice
        End Get
        Set(value As Decimal)
            Me.mPrice = value
        End Set
    End Property
    Private mExVat As Boolean

    Public Property ExVat() As Boolean
        Get
            Return Me.mExVat
        End Get
        Set(value As Boolean)
            Me.mExVat = value
        End Set
    End Property

    Public Property Article As Article
End Class
