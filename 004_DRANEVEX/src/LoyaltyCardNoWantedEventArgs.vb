' Carries a card number and its card type, both set by whoever handles the request.
Public Class LoyaltyCardNoWantedEventArgs
    Public Property CardNo As Long
    Public Property CardNoType As LoyaltyCardTypeEnum

End Class
