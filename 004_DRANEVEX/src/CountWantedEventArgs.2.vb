''' <summary>
''' Asks a handler for a decimal quantity of one kind, weight or tare, together with a minimum. The
''' kind and the minimum are fixed in the constructor and are read-only. Count and CountSpecified
''' are set separately, and Count's setter leaves the flag alone. MinCount is only stored, and
''' nothing here holds Count to it.
''' </summary>
Public Class CountWantedEventArgs
    Private mCount As Decimal
    Private mMinCount As Decimal
    Private mCountType As CountTypeEnum
    Public ReadOnly Property CountType() As CountTypeEnum
        Get
            Return Me.mCountType
        End Get
    End Property
    Public Enum CountTypeEnum
        Weight
        Tare
    End Enum

    Public Property Count() As Decimal
        Get
            Return Me.mCount
        End Get
        Set(value As Decimal)
            Me.mCount = Value
        End Set
    End Property
    Public Property CountSpecified() As Boolean

    Public ReadOnly Property MinCount() As Decimal
        Get
            Return Me.mMinCount
        End Get
    End Property

    Public Sub New(CountType As CountTypeEnum, MinCount As Decimal)
        Me.mCountType = CountType
        Me.mMinCount = MinCount
    End Sub
End Class
