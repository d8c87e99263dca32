' Completion delegates of the loyalty service proxy (GalderelLoyalty) that no other file of the reference holds.
Namespace no.galderel.GaldeRelLoyalty

    ''' <summary>
    ''' There is one handler type per asynchronous loyalty operation. Each takes the sender and the
    ''' completion-argument type of that operation alone, so attaching it to another operation's
    ''' completed event does not compile.
    ''' </summary>
    Public Delegate Sub LoyaltySaleCompletedEventHandler(ByVal sender As Object, ByVal e As LoyaltySaleCompletedEventArgs)
    Public Delegate Sub LoyaltyUpdateCompletedEventHandler(ByVal sender As Object, ByVal e As LoyaltyUpdateCompletedEventArgs)
    Public Delegate Sub LoyaltyUseDiscountCompletedEventHandler(ByVal sender As Object, ByVal e As LoyaltyUseDiscountCompletedEventArgs)
    Public Delegate Sub LoyaltyVerifyCompletedEventHandler(ByVal sender As Object, ByVal e As LoyaltyVerifyCompletedEventArgs)
    Public Delegate Sub LoyaltyCancelCompletedEventHandler(ByVal sender As Object, ByVal e As LoyaltyCancelCompletedEventArgs)
    Public Delegate Sub CheckLoyaltyCardCompletedEventHandler(ByVal sender As Object, ByVal e As CheckLoyaltyCardCompletedEventArgs)

End Namespace
