''' <summary>
''' Pairs a decimal amount with a SelviFenGroup created in the constructor and given only the passed
''' ID; both values are exposed read-only after construction.
''' </summary>
Public Class ExtraAmountDtg
    Private _SelviFenGroup As SelviFenGroup
    Private _Amount As Decimal

    Public Sub New(dtgId As Integer, amount As Decimal)
        _SelviFenGroup = New SelviFenGroup()
        Me.SelviFenGroup.ID = dtgId
        _Amount = amount
    End Sub

    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            Return _SelviFenGroup
        End Get
    End Property

    Public ReadOnly Property Amount() As Decimal
        Get
            Return _Amount
        End Get
    End Property
End Class
