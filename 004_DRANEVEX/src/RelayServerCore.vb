' The relay server's own start and stop: it registers this shop database as a service at the
' relay server (under "licence<TAB>server<TAB>db", the name the relay clients in ALTALIOLink look
' for) and hands every packet the relay delivers to mRelayService_Received. Commands that must not
' be cut off are listed in mImportantThreads while they run, and long commands can be cancelled
' through mCancelSources.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Public Class RelayServer

    Private Shared mRelayService As RelayService.RelayService
    Private Shared mCancelSources As New ConcurrentDictionary(Of Integer, CancellationTokenSource)
    Private Shared mImportantThreads As New ConcurrentDictionary(Of Integer, String)
    ''' <summary>
    ''' Cancelled by StopServer: the commands that must not be cut off check it between their steps.
    ''' </summary>
    Private Shared mCancelSource As New CancellationTokenSource

    ''' <summary>
    ''' Raised when the relay server sends the list of clients that may reach this service.
    ''' </summary>
    Public Shared Event AccessListReceived As EventHandler(Of GetAccessListEventArgs)

    ''' <summary>
    ''' Raised by StopServer once for each command that is still running while the server stops.
    ''' </summary>
    Public Shared Event StopServerMessage As StopServerMessageEventHandler

    ''' <summary>
    ''' Address and port of the relay server; the relay clients (ALTALIOLink) connect to the same.
    ''' </summary>
    Public Shared Property IpAddress As String = String.Empty
    Public Shared Property Port As Integer

    ''' <summary>
    ''' Registers this database at the relay server and starts answering its packets. Returns
    ''' False when the relay server can't be reached.
    ''' </summary>
    Public Shared Function Start() As Boolean
        If mRelayService IsNot Nothing Then Return True
        If mCancelSource.IsCancellationRequested Then mCancelSource = New CancellationTokenSource
        Dim serverAndDb As String = PELLANOR.Database.GetServerAndDbName.ToLower
        Dim service As New RelayService.RelayService
        AddHandler service.Received, AddressOf mRelayService_Received
        If Not service.Start(IpAddress, Port, Setup.SharedLicenceNo & vbTab & serverAndDb, PELLANOR.Encrypting.Encrypt(serverAndDb.Replace(vbTab, ","), Setup.SharedLicenceNo)) Then
            RemoveHandler service.Received, AddressOf mRelayService_Received
            Return False
        End If
        mRelayService = service
        Return True
    End Function

    ''' <summary>
    ''' Stops answering: tells through StopServerMessage which commands were still running,
    ''' cancels the cancellable ones and leaves the relay server.
    ''' </summary>
    Public Shared Sub StopServer()
        For Each running As String In mImportantThreads.Values
            RaiseEvent StopServerMessage(running)
        Next
        mCancelSource.Cancel()
        For Each source As CancellationTokenSource In mCancelSources.Values
            source.Cancel()
        Next
        mCancelSources.Clear()
        If mRelayService IsNot Nothing Then
            RemoveHandler mRelayService.Received, AddressOf mRelayService_Received
            mRelayService.Stop()
            mRelayService = Nothing
        End If
    End Sub

    ''' <summary>
    ''' One mobile payment the relay server waits for: the payment, the client packet it answers,
    ''' and the outcome that PaymentFinished hands over before it releases ResetEvent.
    ''' </summary>
    Private Class ClassForAsynchPayment
        Public packet As RelayService.Packet
        Public Vipps As MobilePayment.Vipps
        Public ResetEvent As AutoResetEvent
        Public Result As MobilePayment.PaymentFinishedEventArgs

        ''' <summary>
        ''' Passes the payment link on to the client as a status text, so the payer can open it.
        ''' </summary>
        Public Sub VippsPaymentInfoReceived(sender As Object, e As MobilePayment.PaymentInfoReceivedEventArgs)
            mRelayService.Send(255, e.ShortLink, packet.Id)
        End Sub

        Public Sub VippsPaymentFinished(sender As Object, e As MobilePayment.PaymentFinishedEventArgs)
            Result = e
            ResetEvent.Set()
        End Sub
    End Class

End Class

''' <summary>
''' The command numbers of the relay protocol, as the clients send them and mRelayService_Received
''' answers them (IsCommandActivated lists the ones this server takes). Numbers 18, 20, 38-41, 46,
''' 58 and 59 are not in use; 69-73 are the commands the older numbered handler didn't have.
''' </summary>
Public Enum TalkingALTALIO_Command
    ExtendedSQL = 1
    GetStatistics = 2
    GetSystemInfo = 3
    GetNegativeArticles = 4
    GetArticleGroupStatistics = 5
    GetArticleStatistics = 6
    GetTurnoverSinceDateTime = 7
    GetArticle = 8
    GetMunicipalitySales = 9
    GetRegionSales = 10
    GetHourSales = 11
    GetArticleImage = 12
    GetWebshopstatus = 13
    DownloadWebshopOrders = 14
    GetTurnover = 15
    PrintInvoice = 16
    GetOrdersReadyForJournal = 17
    GetSelvifensReadyForJournal = 19
    PrintInvoiceJournal = 21
    PrintCashJournalCopy = 22
    PrintInvoiceJournalCopy = 23
    PrintCashJournal = 24
    GetCustomers = 25
    GetArticleStockByEan = 26
    GetParkedOrdersList = 27
    IsCommandActivated = 28
    SetEmailAddress = 29
    SetAdminEmailAddress = 30
    DownloadArticles = 31
    SendExtendedSQL = 32
    SendHandheldOrder = 33
    GetHandheldOrderExistsByDeviceId = 34
    GetReceipt = 35
    GetOrderStatus = 36
    SettleWithMobilePayment = 37
    GetButtonMaps = 42
    GetFavourites = 43
    AddFavourite = 44
    RemoveFavourite = 45
    GetBasicData = 47
    GetOpenOrders = 48
    PostOrder = 49
    PostPayment = 50
    GetSettings = 51
    GetReceipt2 = 52
    PrintCashJournal2 = 53
    PrintSelvifensCopy = 54
    GetReceiptHtml = 55
    PrintMessage = 56
    PrintReceipt = 57
    GetBasicData2 = 60
    GetOpenOrders2 = 61
    PostOrder2 = 62
    PostPayment2 = 63
    GetSettings2 = 64
    GetReceipt3 = 65
    GetReceiptHtml2 = 66
    PrintMessage2 = 67
    PrintReceipt2 = 68
    RefundPayment = 69
    CancelOrder = 70
    CancelOrderCheckStatus = 71
    GetGlobalData = 72
    PingRelayServer = 73
End Enum
