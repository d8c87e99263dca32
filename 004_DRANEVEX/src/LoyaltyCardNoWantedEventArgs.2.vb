''' <summary>
''' Holds a 64-bit loyalty card number and its card type.
''' </summary>
Public Class LoyaltyCardNoWantedEventArgs
    Public Property CardNo As Int64
    Public Property CardNoType As LoyaltyCardTypeEnum
End Class
