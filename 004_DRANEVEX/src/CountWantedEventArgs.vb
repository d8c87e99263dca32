' Event data for a weight or tare prompt. CountType and MinCount are fixed at construction, while
' the handler sets Count and CountSpecified.
Public Class CountWantedEventArgs
    Private mCount, mMinCount As Decimal
    Private mCountType As CountTypeEnum

    Public Sub New(ByVal CountType As CountTypeEnum, ByVal MinCount As Decimal)
        mCountType = CountType
        mMinCount = MinCount
    End Sub

    ''' <summary>
    ''' Nothing here compares Count with MinCount, so any bound check is left to the code that reads
    ''' it.
    ''' </summary>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            mCount = value
        End Set
    End Property

    Public Property CountSpecified As Boolean

    Public ReadOnly Property MinCount() As Decimal
        Get
            Return mMinCount
        End Get
    End Property

    Public ReadOnly Property CountType() As CountTypeEnum
        Get
            Return mCountType
        End Get
    End Property

    Public Enum CountTypeEnum
        Weight
        Tare
    End Enum
End Class
