' Completion delegates of the dashboard service proxy that no other file of the reference holds.
Namespace no.galderel.dashboard

    Public Delegate Sub ReportTurnoverCompletedEventHandler(ByVal sender As Object, ByVal e As ReportTurnoverCompletedEventArgs)
    Public Delegate Sub GetTurnoverBudgetCompletedEventHandler(ByVal sender As Object, ByVal e As GetTurnoverBudgetCompletedEventArgs)

End Namespace
