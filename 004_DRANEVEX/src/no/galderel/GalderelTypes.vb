' Completion delegates of the shop licence service proxy (no.galderel.WebShop) that no other file of the reference holds.
Namespace no.galderel

    Public Delegate Sub ReportTurnoverCompletedEventHandler(ByVal sender As Object, ByVal e As ReportTurnoverCompletedEventArgs)
    Public Delegate Sub GetWebshopInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetWebshopInfoCompletedEventArgs)
    Public Delegate Sub CheckLicenceCompletedEventHandler(ByVal sender As Object, ByVal e As CheckLicenceCompletedEventArgs)

End Namespace
