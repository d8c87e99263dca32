' Completion delegates of the gift card service proxy (GaldeRelGiftCard) that no other file of the reference holds.
Namespace no.galderel.GaldeRelGiftCard

    ''' <summary>
    ''' Each delegate is the handler type for the completed event of one asynchronous gift card
    ''' operation and receives that operation's own completion arguments.
    ''' </summary>
    Public Delegate Sub CheckBalanceCompletedEventHandler(ByVal sender As Object, ByVal e As CheckBalanceCompletedEventArgs)
    Public Delegate Sub GetGiftCardListCompletedEventHandler(ByVal sender As Object, ByVal e As GetGiftCardListCompletedEventArgs)
    Public Delegate Sub SaleCompletedEventHandler(ByVal sender As Object, ByVal e As SaleCompletedEventArgs)
    Public Delegate Sub IssueCompletedEventHandler(ByVal sender As Object, ByVal e As IssueCompletedEventArgs)
    Public Delegate Sub UseCreditNoteCompletedEventHandler(ByVal sender As Object, ByVal e As UseCreditNoteCompletedEventArgs)
    ''' <summary>
    ''' Sale and Use each have a Cancel counterpart (CancelSale, CancelUse), and UseCreditNote has
    ''' CancelCreditNoteUse; each is a separate operation with its own handler and argument type.
    ''' </summary>
    Public Delegate Sub CancelCreditNoteUseCompletedEventHandler(ByVal sender As Object, ByVal e As CancelCreditNoteUseCompletedEventArgs)
    Public Delegate Sub UseCompletedEventHandler(ByVal sender As Object, ByVal e As UseCompletedEventArgs)
    Public Delegate Sub CancelUseCompletedEventHandler(ByVal sender As Object, ByVal e As CancelUseCompletedEventArgs)
    Public Delegate Sub CancelSaleCompletedEventHandler(ByVal sender As Object, ByVal e As CancelSaleCompletedEventArgs)

End Namespace
