' Event data holding a decimal stock change and a flag for whether it was saved.
Imports PELLANOR.Data.Serialisation
Imports DRANEVEX.BO
Imports PELLANOR


Public Class StockChangeEventArgs
    Inherits EventArgs

    Public Sub New()
    End Sub

    Public Sub New(StockChange As Decimal)
        Me.StockChange = StockChange
    End Sub

    Public Property StockChange As Decimal
    ''' <summary>
    ''' False by default, since neither constructor sets it.
    ''' </summary>
    Public Property StockChangePersisted As Boolean
End Class
