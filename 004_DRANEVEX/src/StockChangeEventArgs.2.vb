''' <summary>
''' Carries event data for a stock change: a decimal amount and a flag recording whether that change
''' was persisted. The parameterless constructor leaves the amount at zero and the flag False, and
''' both properties remain writable after construction.
''' </summary>
Public Class StockChangeEventArgs
    Inherits EventArgs
    Public Sub New()
    End Sub
    Public Sub New(ByVal StockChange As Decimal)
        Me.StockChange = StockChange
    End Sub
    Private _StockChange As Decimal
    Public Property StockChange() As Decimal
        Get
            Return _StockChange
        End Get
        Set(ByVal value As Decimal)
            _StockChange = value
        End Set
    End Property
    Private _StockChangePersisted As Boolean
    Public Property StockChangePersisted() As Boolean
        Get
            Return _StockChangePersisted
        End Get
        Set(ByVal value As Boolean)
            _StockChangePersisted = value
        End Set
    End Property

End Class
