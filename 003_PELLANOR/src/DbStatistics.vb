''' <summary>
''' How fast the database answers, measured once by GetDbVersion, so that callers can lower the
''' number of rows they handle in one go on a slow connection.
''' </summary>
Public Class DbStatistics
    ''' <summary>
    ''' A round trip at or under this many milliseconds counts as a fast server.
    ''' </summary>
    Private Const FastMilliseconds As Double = 10
    Private Shared mRoundTripTicks As Long

    Public Shared Sub InitStatistics(ByVal roundTripTicks As Long)
        mRoundTripTicks = roundTripTicks
    End Sub

    ''' <summary>
    ''' DefaultValue on a fast or unmeasured server; on a slower one it shrinks in proportion, to at least 1.
    ''' </summary>
    Public Shared Function GetThreshold(ByVal ForType As Type, ByVal DefaultValue As Integer) As Integer
        Dim ms As Double = TimeSpan.FromTicks(mRoundTripTicks).TotalMilliseconds
        If ms <= FastMilliseconds Then Return DefaultValue
        Return Math.Max(1, CInt(DefaultValue * FastMilliseconds / ms))
    End Function
End Class
