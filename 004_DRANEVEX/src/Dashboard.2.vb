' Keeps a store's daily turnover figures pushed to external dashboard services whenever orders
' change. Instance members load and save the settings row in the dashboard table, while the shared
' members do the actual work. Activate reads that same row, and if sending is on it hooks the
' order save and delete events. Those events write (order type, day) entries into the
' dashboardqueue table and start a periodic timer. Each timer tick, and the first start, runs a
' background worker that drains the queue one row at a time: it recomputes that day's totals from
' the order tables, sends them, and deletes the row on success or stores the returned error text
' on it. Activate must run first, because the shared connection string used for queue writes is
' set only there.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Timers
Imports PELLANOR
Imports Newtonsoft.Json
Imports DRANEVEX.no.galderel.dashboard

Public Class Dashboard
    Public Property SendTurnover As Boolean ' Dette er en vanlig property - den skal lagre og hente verdien av _SendTurnover.
    ''' <summary>
    ''' Empty means only the web-service client in SendToAltalio is used; a non-empty value is also
    ''' posted to as JSON. This instance copy is what Save writes, while the running updater uses
    ''' its own shared copy read in Activate.
    ''' </summary>
    Public Property DashboardRESTUrl As String = String.Empty

    ''' <summary>
    ''' Loads the settings from the first row of the dashboard table. If the table has no row, the
    ''' properties keep their current values; NULL columns become False and an empty string.
    ''' </summary>
    Public Sub Fetch()
        Using c As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = c.CreateCommand
            cmd.CommandText = "Select SendTurnover, DashboardRESTUrl from dashboard"
            c.Open()
            Dim r As SqlDataReader = cmd.ExecuteReader
            If r.Read Then
                If r.IsDBNull(0) Then
                    SendTurnover = False
                Else
                    SendTurnover = r.GetBoolean(0)
                End If
                If r.IsDBNull(1) Then
                    DashboardRESTUrl = String.Empty
                Else
                    DashboardRESTUrl = r.GetString(1)
                End If
            End If
            r.Close()
            c.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Upserts the settings. The update touches every row of the dashboard table, and a row is
    ''' inserted only when the update affected none, so repeated saves never add a second row.
    ''' Changes do not reach a running updater until Activate is called again.
    ''' </summary>
    Public Sub Save()
        Using c As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = c.CreateCommand
            cmd.Parameters.AddWithValue("SendTurnover", SendTurnover)
            cmd.Parameters.AddWithValue("DashboardRESTUrl", DashboardRESTUrl)
            cmd.CommandText = "update dashboard set SendTurnover=@SendTurnover, DashboardRESTUrl=@DashboardRESTUrl"
            c.Open()
            If cmd.ExecuteNonQuery = 0 Then
                cmd.CommandText = "insert into dashboard (SendTurnover, DashboardRESTUrl) values (@SendTurnover, @DashboardRESTUrl)"
                cmd.ExecuteNonQuery()
            End If
            c.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Timer period in minutes. Activate sets it only when sending is enabled, and it is read when
    ''' RunTimer first creates the timer.
    ''' </summary>
    Private Shared mInterval As Integer

    #Region " Database update "

    ''' <summary>
    ''' Payload posted by SendToREST. Json.NET serializes these public fields by name, so their
    ''' names and types form the JSON contract; renaming one changes what the receiving service
    ''' sees.
    ''' </summary>
    Private Class RevioData
        Public ButikkID As Integer
        Public Dato As String
        Public IsoDato As Date
        Public OmsetningInklMva As Decimal
        Public OmsetningEksMva As Decimal
        Public AntallKunder As Integer
        Public BFKroner As Decimal
        Public ButikkNavn As String
        Public RegionNavn As String
        ''' <summary>
        ''' Filled with one entry per article number, in article-number order.
        ''' </summary>
        Public Varer As RevioArticleData()
        ''' <summary>
        ''' One entry per VAT rate for the whole day.
        ''' </summary>
        Public OmsetningPrSats As List(Of RevioMvaData) = New List(Of RevioMvaData)
    End Class

    ''' <summary>
    ''' One article's totals for the day, merged from several query rows when the article sold at
    ''' more than one VAT rate.
    ''' </summary>
    Private Class RevioArticleData
        Public VareNummer As String
        Public Navn As String
        Public VGNavn As String
        Public VGNummer As Integer
        Public Antall As Integer
        Public InkMva As Decimal
        Public EksMva As Decimal
        Public BFKroner As Decimal
        ''' <summary>
        ''' One entry per VAT rate the article sold at, each holding only that rate's share.
        ''' </summary>
        Public OmsetningPrSats As List(Of RevioMvaData) = New List(Of RevioMvaData)
    End Class

    ''' <summary>
    ''' Net and gross turnover for one VAT percentage; used both for the day totals and per article.
    ''' </summary>
    Private Class RevioMvaData
        Public MvaSats As Decimal
        Public OmsetningInklMva As Decimal
        Public OmsetningEksMva As Decimal
    End Class

    ''' <summary>
    ''' Starts dashboard updating. Deactivate runs first so handlers are never attached twice and
    ''' any old timer and worker are dropped. The settings row is read again here rather than taken
    ''' from the instance properties. Any database error is swallowed and leaves sendTurnover False,
    ''' so activation then quietly does nothing. Interval is in minutes and must be positive,
    ''' because RunTimer turns it into a Timer period and the Timer constructor rejects zero.
    ''' </summary>
    Public Shared Sub Activate(Interval As Integer)
        Deactivate()
        Dim sendTurnover As Boolean = False
        ' Captured once, so background work keeps using this connection string even if the current
        ' database changes later.
        mDatabase = Database.CurrentDatabase

        Try
            Using c As New SqlConnection(mDatabase)
                Dim cmd As SqlCommand = c.CreateCommand
                cmd.CommandText = "Select SendTurnover, DashboardRESTUrl from dashboard"
                c.Open()
                Dim r As SqlDataReader = cmd.ExecuteReader
                If r.Read Then
                    If r.IsDBNull(0) Then
                        sendTurnover = False
                    Else
                        sendTurnover = r.GetBoolean(0)
                    End If
                    If r.IsDBNull(1) Then
                        mDashboardRESTUrl = String.Empty
                    Else
                        mDashboardRESTUrl = r.GetString(1)
                    End If
                End If
                r.Close()
                c.Close()
            End Using
        Catch ex As Exception
        End Try

        ' Order events are hooked only when sending is on; otherwise the shared fields are
        ' cleared, so queue writes fail silently.
        If sendTurnover Then
            AddHandler Order.SharedDelete, AddressOf UpdateDashboardDelete
            AddHandler Order.SharedSaved, AddressOf UpdateDashboardSave
            mInterval = Interval
        Else
            mDatabase = String.Empty
            mDashboardRESTUrl = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Undoes Activate: unhooks the order events, drops the timer and the worker, and clears the
    ''' connection string and URL. RemoveHandler for a handler that was never added does nothing, so
    ''' this can be called whether or not Activate succeeded.
    ''' </summary>
    Public Shared Sub Deactivate()
        RemoveHandler Order.SharedDelete, AddressOf UpdateDashboardDelete
        RemoveHandler Order.SharedSaved, AddressOf UpdateDashboardSave
        StopTimer()
        ' CancelAsync only sets a flag. A worker already inside Updater keeps running until its
        ' loop next checks CancellationPending, and may still be finishing a send.
        StopUpdater()
        mDatabase = String.Empty
        mDashboardRESTUrl = String.Empty
    End Sub

    ''' <summary>
    ''' Queues the saved order's day under its type code (1 cash, 2 credit, 3 webshop), plus the day
    ''' it was first dated if that differs, so that moving an order from one day to another
    ''' recomputes both days. Other order types queue nothing but still start the timer.
    ''' </summary>
    Public Shared Sub UpdateDashboardSave(sender As Object, e As SavedEventArgs)
        If TypeOf (sender) Is Order Then
            Dim Order As Order = sender
            Select Case Order.OrderType
                Case OrderType.Cash
                    AddToDashboardQueue(1, Order.OrderDate.Date)
                    ' Example: an order first dated Monday and re-saved as Tuesday queues Tuesday
                    ' above and Monday on the next line.
                    If DateTime.Compare(Order.GetInitialOrderDate.Date, Order.OrderDate.Date) <> 0 Then
                        AddToDashboardQueue(1, Order.GetInitialOrderDate.Date)
                    End If
                Case OrderType.Credit
                    AddToDashboardQueue(2, Order.OrderDate.Date)
                    If DateTime.Compare(Order.GetInitialOrderDate.Date, Order.OrderDate.Date) <> 0 Then
                        AddToDashboardQueue(2, Order.GetInitialOrderDate.Date)
                    End If
                Case OrderType.Webshop
                    AddToDashboardQueue(3, Order.OrderDate.Date)
                    If DateTime.Compare(Order.GetInitialOrderDate.Date, Order.OrderDate.Date) <> 0 Then
                        AddToDashboardQueue(3, Order.GetInitialOrderDate.Date)
                    End If
            End Select
            ' The timer is started lazily, on the first order change after activation.
            RunTimer()
        End If
    End Sub

    ''' <summary>
    ''' A deleted order is queued only for its initial date. That day is recomputed without the
    ''' order, so removing a day's last order sends zeros rather than nothing.
    ''' </summary>
    Public Shared Sub UpdateDashboardDelete(sender As Object, e As DeletedEventArgs)
        If TypeOf (sender) Is Order Then
            Dim Order As Order = sender
            Select Case Order.OrderType
                Case OrderType.Cash
                    AddToDashboardQueue(1, Order.GetInitialOrderDate.Date)
                Case OrderType.Credit
                    AddToDashboardQueue(2, Order.GetInitialOrderDate.Date)
                Case OrderType.Webshop
                    AddToDashboardQueue(3, Order.GetInitialOrderDate.Date)
            End Select
            RunTimer()
        End If
    End Sub

    ''' <summary>
    ''' Marks a (type, day) pair as pending. The update clears returnmessage on an existing row, so
    ''' a day that failed before becomes eligible again. If no row is updated, the pair is inserted.
    ''' This also happens when the updater currently holds that row locked, since readpast skips it;
    ''' the second row makes the day be sent again with the newer data. All errors are swallowed,
    ''' including an empty connection string after Deactivate.
    ''' </summary>
    Public Shared Sub AddToDashboardQueue(orderType As Integer, dateTime As DateTime)
        Try
            Using c As New SqlConnection(mDatabase)
                Dim cmd As SqlCommand = c.CreateCommand
                cmd.CommandText = "update dashboardqueue set returnmessage=null from dashboardqueue with (updlock, readpast) where ordertype=@ordertype and datetime=@datetime"
                cmd.Parameters.AddWithValue("ordertype", orderType)
                cmd.Parameters.AddWithValue("datetime", dateTime)
                c.Open()
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.CommandText = "Insert into dashboardqueue (ordertype,datetime) values (@ordertype, @datetime)"
                    cmd.ExecuteNonQuery()
                End If
                c.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Single shared worker; Nothing until RunUpdater first needs it, and again after StopUpdater.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker
    ''' <summary>
    ''' Periodic tick that re-runs the updater; Nothing while inactive.
    ''' </summary>
    Private Shared mTimer As Timer
    ''' <summary>
    ''' Connection string captured by Activate; empty when inactive.
    ''' </summary>
    Private Shared mDatabase As String
    ''' <summary>
    ''' REST target read by Activate; empty means no REST send.
    ''' </summary>
    Private Shared mDashboardRESTUrl As String

    ''' <summary>
    ''' Creating the timer also runs the updater at once, so the first change after activation is
    ''' sent immediately and later changes wait for the next tick. Example: Interval 5 gives a
    ''' period of 5 * 60 * 1000 = 300000 ms. With AutoReset, the timer keeps ticking even when the
    ''' queue is empty.
    ''' </summary>
    Private Shared Sub RunTimer()
        If mTimer Is Nothing Then
            mTimer = New Timer(mInterval * 60 * 1000)
            AddHandler mTimer.Elapsed, AddressOf mTimer_Elapsed
            mTimer.AutoReset = True
            mTimer.Start()
            RunUpdater()
        Else
            If Not mTimer.Enabled Then
                mTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires on a thread-pool thread; RunUpdater ignores the tick if the previous run is still
    ''' busy.
    ''' </summary>
    Private Shared Sub mTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        RunUpdater()
    End Sub

    Private Shared Sub StopTimer()
        If mTimer IsNot Nothing Then
            mTimer.Stop()
            mTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The IsBusy check means at most one drain runs at a time. A tick during a long run is simply
    ''' skipped, and rows queued meanwhile are picked up by the running loop or by the next tick.
    ''' </summary>
    Private Shared Sub RunUpdater()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker()
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf Updater
        End If

        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Disposing and forgetting the worker lets RunUpdater create a fresh one; a DoWork handler
    ''' already running on the old instance is not interrupted.
    ''' </summary>
    Private Shared Sub StopUpdater()
        If mWorker IsNot Nothing Then
            mWorker.CancelAsync()
            mWorker.Dispose()
            mWorker = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Drains the queue on the worker thread. Each pass opens a transaction and takes one row whose
    ''' returnmessage is null, using updlock and readpast so another process draining the same table
    ''' skips it instead of waiting. That lock is held while the day is recomputed and sent. A
    ''' non-empty result is stored as returnmessage, which hides the row from later passes until
    ''' AddToDashboardQueue clears it; an empty result deletes the row. The loop ends when no
    ''' pending row is left or cancellation is requested, and exceptions are not caught here.
    ''' </summary>
    Private Shared Sub Updater(sender As Object, e As DoWorkEventArgs)
        Dim backGroundWorker As BackgroundWorker = sender
        If backGroundWorker.CancellationPending Then
            e.Cancel = True
            Return
        End If

        Using c As New SqlConnection(mDatabase)
            c.Open()
            Dim isMessage As Boolean = True
            While isMessage
                If backGroundWorker.CancellationPending Then
                    e.Cancel = True
                    Return
                End If
                Dim tr As SqlTransaction = c.BeginTransaction
                Dim cmd As SqlCommand = c.CreateCommand
                cmd.Transaction = tr
                cmd.CommandText = "Select top 1 dashboardqueueid, ordertype, datetime from dashboardqueue with (updlock, readpast) where returnmessage is null "
                Dim r As SqlDataReader = cmd.ExecuteReader
                isMessage = r.Read
                If isMessage Then
                    Dim id As Integer = r.GetInt32(0)
                    Dim orderType As Integer = r.GetInt32(1)
                    Dim datetime As DateTime = r.GetDateTime(2)
                    ' The reader must be closed before the same connection runs the update or
                    ' delete below.
                    r.Close()
                    Dim result As String
                    ' Codes 1 to 3 are handled alike. Any other code gets a fixed error text, so
                    ' the row stays parked rather than being retried on every pass.
                    Select Case orderType
                        Case 1
                            result = UpdateDashboard(orderType, datetime)
                        Case 2
                            result = UpdateDashboard(orderType, datetime)
                        Case 3
                            result = UpdateDashboard(orderType, datetime)
                        Case Else
                            result = "Ukjent oppdateringstype"
                    End Select
                    If result <> String.Empty Then
                        cmd.Parameters.AddWithValue("message", result)
                        ' id comes from the Int32 column just read, so it is concatenated
                        ' directly; the message goes in as a parameter.
                        cmd.CommandText = "update dashboardqueue set returnmessage=@message where dashboardqueueid=" & id
                        cmd.ExecuteNonQuery()
                    Else
                        cmd.CommandText = "delete from dashboardqueue where dashboardqueueid=" & id
                        cmd.ExecuteNonQuery()
                    End If
                    tr.Commit()
                Else
                    r.Close()
                End If
            End While
        End Using

    End Sub

    ''' <summary>
    ''' Returns an empty string on success, otherwise the error text. With a REST URL set, the
    ''' web-service report goes first and the REST post runs only if that report succeeded; a
    ''' failure in either marks the row, and both sends are repeated on retry.
    ''' </summary>
    Private Shared Function UpdateDashboard(orderType As Integer, datetime As Date) As String
        If Not String.IsNullOrEmpty(mDashboardRESTUrl) Then
            Dim result = SendToAltalio(orderType, datetime)
            If Not String.IsNullOrEmpty(result) Then Return result

            Return SendToREST(orderType, datetime, mDashboardRESTUrl)
        End If

        Return SendToAltalio(orderType, datetime)
    End Function

    ''' <summary>
    ''' Reports one day's totals for one order type through the imported web-service client and
    ''' returns its error text. The window runs from the given midnight to 23:59 of the same day,
    ''' and the event handlers pass dates with the time stripped. Each query aggregates without
    ''' GROUP BY, so it always yields exactly one row, with isnull turning an empty day into zero
    ''' sums and the counts giving 0.
    ''' </summary>
    Private Shared Function SendToAltalio(ByVal orderType As Integer, datetime As Date) As String

        Using conn As New SqlConnection(mDatabase)
            Using cmd As SqlCommand = conn.CreateCommand
                cmd.CommandText = "Select LicenceNo from setup"
                conn.Open()
                ' Converted implicitly to Integer from whatever the scalar returns.
                Dim licenceNo As Integer = cmd.ExecuteScalar
                ' These parameters stay on the command through every later CommandText change
                ' below.
                cmd.Parameters.AddWithValue("FromDate", datetime)
                cmd.Parameters.AddWithValue("ToDate", datetime.AddDays(1).AddMinutes(-1))
                Dim errors As String = String.Empty

                Dim kafRestClient As New no.galderel.dashboard.Dashboard
                Select Case orderType
                    Case 1
                        ' Column order: 0 cost-based margin (net minus cost times count), 1
                        ' discount (count times gross price minus gross amount), 2 gross amount, 3
                        ' distinct orders, 4 order lines, 5 quantity, 6 net amount. Only line
                        ' types below 2 count. Lines are dropped when their article, customer or
                        ' order template is flagged ExcludeTurnover, and a missing joined row
                        ' counts as not excluded.
                        cmd.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType=1 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        Using reader As SqlDataReader = cmd.ExecuteReader
                            If reader.Read Then
                                ' Arguments pass the columns in the order 2, 1, 0, 3, 4, 5, 6; all
                                ' three types use this mapping.
                                errors = kafRestClient.ReportTurnover(
                                    licenceNo,
                                    datetime,
                                    orderType,
                                    reader.GetDecimal(2),
                                    reader.GetDecimal(1),
                                    reader.GetDecimal(0),
                                    reader.GetInt32(3),
                                    reader.GetInt32(4),
                                    reader.GetDecimal(5),
                                    reader.GetDecimal(6),
                                    False)
                            End If
                        End Using
                    ' Credit orders are reported twice: first the invoiced ones (InvoiceNo above
                    ' 0) with the last flag False, then the uninvoiced ones with it True.
                    Case 2
                        ' Kreditt
                        cmd.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType=2 and Orders.InvoiceNo>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        ' Faktura
                        Using reader As SqlDataReader = cmd.ExecuteReader
                            If reader.Read Then
                                errors = kafRestClient.ReportTurnover(
                                    licenceNo,
                                    datetime,
                                    orderType,
                                    reader.GetDecimal(2),
                                    reader.GetDecimal(1),
                                    reader.GetDecimal(0),
                                    reader.GetInt32(3),
                                    reader.GetInt32(4),
                                    reader.GetDecimal(5),
                                    reader.GetDecimal(6),
                                    False)
                                ' An error from the invoiced report returns at once, skipping the
                                ' uninvoiced report; otherwise the second call's result alone
                                ' decides the return value.
                                If Not String.IsNullOrWhiteSpace(errors) Then Return errors
                            End If
                        End Using

                        ' Uninvoiced means InvoiceNo NULL or 0, so the two credit queries never
                        ' count the same order.
                        cmd.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType=2 and (Orders.InvoiceNo is null or Orders.InvoiceNo=0) and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        ' Kreditt
                        Using reader As SqlDataReader = cmd.ExecuteReader
                            If reader.Read Then
                                errors = kafRestClient.ReportTurnover(
                                    licenceNo,
                                    datetime,
                                    orderType,
                                    reader.GetDecimal(2),
                                    reader.GetDecimal(1),
                                    reader.GetDecimal(0),
                                    reader.GetInt32(3),
                                    reader.GetInt32(4),
                                    reader.GetDecimal(5),
                                    reader.GetDecimal(6),
                                    True)
                            End If
                        End Using
                    Case 3
                        ' Webshop
                        cmd.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType=3 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        Using reader As SqlDataReader = cmd.ExecuteReader
                            If reader.Read Then
                                errors = kafRestClient.ReportTurnover(
                                    licenceNo,
                                    datetime,
                                    orderType,
                                    reader.GetDecimal(2),
                                    reader.GetDecimal(1),
                                    reader.GetDecimal(0),
                                    reader.GetInt32(3),
                                    reader.GetInt32(4),
                                    reader.GetDecimal(5),
                                    reader.GetDecimal(6),
                                    False)
                            End If
                        End Using
                End Select

                ' Empty when the report succeeded, or when the type matched no case.
                Return errors
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Builds one day's RevioData and posts it as JSON to Url, returning the trimmed response body;
    ''' the updater treats that body as an error unless it is empty. The queries filter on OrderType
    ''' above 0 rather than on orderType, so any queued type for a day sends the same all-types day.
    ''' Database exceptions here are outside the Try and propagate to Updater.
    ''' </summary>
    Private Shared Function SendToREST(ByVal orderType As Integer, datetime As Date, Url As String) As String
        Dim data = New RevioData()

        Using c As New SqlConnection(mDatabase)
            Dim cmd As SqlCommand = c.CreateCommand
            cmd.CommandText = "Select LicenceNo, Name from setup"
            c.Open()
            Using r0 As SqlDataReader = cmd.ExecuteReader
                If r0.Read Then
                    ' ButikkID is an Integer, so the string read here is converted implicitly.
                    data.ButikkID = r0.GetString(0)
                    data.ButikkNavn = r0.GetString(1)
                End If
            End Using

            ' Day totals: column 0 margin, 1 net, 2 gross, 3 distinct orders, assigned to
            ' BFKroner, OmsetningEksMva, OmsetningInklMva and AntallKunder.
            cmd.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.NetAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid) from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
            ' Added after the text is set but before execution, so they apply here; they also
            ' remain for the two later queries.
            cmd.Parameters.AddWithValue("FromDate", datetime)
            cmd.Parameters.AddWithValue("ToDate", datetime.AddDays(1).AddMinutes(-1))
            Using r1 As SqlDataReader = cmd.ExecuteReader
                If r1.Read Then
                    ' Dato gets the date as a string through implicit conversion, whose format
                    ' follows the current culture. IsoDato keeps the Date value, which Json.NET
                    ' writes in ISO 8601 form.
                    data.Dato = datetime
                    data.IsoDato = datetime

                    data.BFKroner = r1.GetDecimal(0)
                    data.OmsetningEksMva = r1.GetDecimal(1)
                    data.OmsetningInklMva = r1.GetDecimal(2)
                    data.AntallKunder = r1.GetInt32(3)
                End If
            End Using

            ' One row per VAT percentage, with that rate's net and gross sums.
            cmd.CommandText = "Select isnull(sum(orderlines.NetAmount),0), isnull(sum(orderlines.GrossAmount),0), OrderLines.VatPercentage from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0) group by OrderLines.VatPercentage"
            Using r2 As SqlDataReader = cmd.ExecuteReader
                While r2.Read
                    Dim mva = New RevioMvaData()
                    mva.OmsetningEksMva = r2.GetDecimal(0)
                    mva.OmsetningInklMva = r2.GetDecimal(1)
                    mva.MvaSats = r2.GetDecimal(2)
                    data.OmsetningPrSats.Add(mva)
                End While
            End Using

            ' Grouped by article and VAT rate and ordered by article number, so all rows of one
            ' article arrive together. The loop below relies on that order to merge them.
            cmd.CommandText = "Select articles.articleno, articles.name, isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.NetAmount),0), isnull(sum(orderlines.GrossAmount),0), isnull(sum(orderlines.[count]),0), Maingroups.Name, MainGroups.MainGroupNo, OrderLines.VatPercentage from orderlines inner join orders on orderlines.orderid=orders.orderid left join articles on articles.articleid=orderlines.articleid left join MainGroups on MainGroups.MainGroupId=Articles.MainGroupId left join customers on customers.customerid=orders.customerid left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid where Orders.OrderType>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0) group by articles.articleno, articles.name, MainGroups.Name, MainGroups.MainGroupNo, OrderLines.VatPercentage order by articles.articleno"
            Using r3 As SqlDataReader = cmd.ExecuteReader
                Dim varer = New List(Of RevioArticleData)
                Dim vare = New RevioArticleData()
                While r3.Read
                    ' Consecutive rows with the same article number are summed into the current
                    ' entry. Example: an article sold for 100 net at 25% and 40 net at 15% arrives
                    ' as two rows and becomes one entry with EksMva 140 and two per-rate entries.
                    If vare.VareNummer = r3.GetString(0) Then
                        vare.BFKroner += r3.GetDecimal(2)
                        vare.EksMva += r3.GetDecimal(3)
                        vare.InkMva += r3.GetDecimal(4)
                        ' Antall is an Integer, so each decimal quantity is converted to a whole
                        ' number when it is added.
                        vare.Antall += r3.GetDecimal(5)
                    Else
                        vare = New RevioArticleData()
                        vare.VareNummer = r3.GetString(0)
                        vare.Navn = r3.GetString(1)

                        vare.BFKroner = r3.GetDecimal(2)
                        vare.EksMva = r3.GetDecimal(3)
                        vare.InkMva = r3.GetDecimal(4)
                        vare.Antall = r3.GetDecimal(5)

                        ' Left null when the article has no main group; the null-ignoring
                        ' serializer settings then omit the field.
                        If Not r3.IsDBNull(6) Then vare.VGNavn = r3.GetString(6)
                        If Not r3.IsDBNull(7) Then vare.VGNummer = r3.GetInt32(7)

                        varer.Add(vare)
                    End If
                    ' Each row, whether a new article or not, adds its own rate entry holding only
                    ' that row's amounts.
                    Dim mva = New RevioMvaData()
                    mva.MvaSats = r3.GetDecimal(8)
                    mva.OmsetningEksMva = r3.GetDecimal(3)
                    mva.OmsetningInklMva = r3.GetDecimal(4)
                    vare.OmsetningPrSats.Add(mva)
                End While
                r3.Close()
                data.Varer = varer.ToArray()
            End Using
        End Using

        Try

            Dim client = New WebClient()

            Dim jsonSettings = New JsonSerializerSettings()
            ' Null fields, such as a missing VGNavn, are left out of the JSON instead of being
            ' sent as null.
            jsonSettings.NullValueHandling = NullValueHandling.Ignore

            Dim data_json = JsonConvert.SerializeObject(data, jsonSettings)

            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            client.Encoding = System.Text.Encoding.UTF8

            Dim response As String
            Try
                ' UploadString posts the body; any non-empty reply becomes the queue row's error
                ' text.
                response = client.UploadString(Url, data_json)
            Catch we As WebException
                ' On an HTTP error with a readable body, that body is returned after a line break,
                ' so the stored message is the server's own text; otherwise the exception message
                ' is returned.
                Dim responseString As String = Nothing
                If we.Response IsNot Nothing Then
                    Dim receiveStream As Stream = we.Response.GetResponseStream
                    If receiveStream IsNot Nothing Then
                        Dim reader As New StreamReader(receiveStream)
                        responseString = responseString & vbCrLf & reader.ReadToEnd
                        Return responseString
                    End If
                End If
                Return we.Message
            Catch ex As Exception
                Return ex.Message
            End Try

            ' Trimmed so that a reply of only whitespace counts as success.
            Return response.Trim
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    #End Region

End Class
