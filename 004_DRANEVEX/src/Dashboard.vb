' Keeps a database queue of (order type, day) pairs whose turnover must be sent again, and works
' through that queue on a background worker. Once Activate finds sending enabled in the dashboard
' settings row, order save and delete events call AddToDashboardQueue and start a repeating timer.
' Each tick runs Updater, which takes one pending row at a time and calls UpdateDashboard. It
' deletes the row on success or stores the returned text on failure. UpdateDashboard reports
' totals through the dashboard service client and, when a REST URL is set, posts a JSON RevioData
' payload after that. Shared fields hold the connection string, URL, interval, timer and worker
' for the whole process, and Deactivate clears them; the instance members Fetch and Save only read
' and write the settings row.
Imports PELLANOR
Imports DRANEVEX.no.galderel.dashboard
Imports Newtonsoft.Json
Imports System.Text
Public Class Dashboard

    ''' <summary>
    ''' Per-article entry in the JSON payload; Json.NET writes each public field under its own name.
    ''' SendToREST fills one instance per article number, summing the figures of all of that
    ''' article's rows and adding one OmsetningPrSats entry per VAT percentage.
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
        Public OmsetningPrSats As New List(Of RevioMvaData)
    End Class

    ''' <summary>
    ''' Turnover for one VAT percentage, used both inside each article and for the whole day.
    ''' </summary>
    Private Class RevioMvaData
        Public MvaSats As Decimal
        Public OmsetningInklMva As Decimal
        Public OmsetningEksMva As Decimal
    End Class

    ''' <summary>
    ''' Root object posted by SendToREST: one store and one day, with the day's totals, the per-VAT
    ''' breakdown and the article list. Fields left Nothing are dropped from the JSON because
    ''' serialization ignores nulls.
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
        Public Varer As RevioArticleData()
        Public OmsetningPrSats As New List(Of RevioMvaData)
    End Class

    ''' <summary>
    ''' Instance settings read and written by Fetch and Save. The background sender does not use
    ''' these; Activate reloads the same row into shared fields, so a change takes effect only after
    ''' Activate is called again.
    ''' </summary>
    Public Property SendTurnover As Boolean
    Public Property DashboardRESTUrl As String = String.Empty

    ''' <summary>
    ''' Loads the first row of the dashboard table into the properties, mapping NULL to False and to
    ''' an empty URL. With no row at all the properties keep their current values.
    ''' </summary>
    Public Sub Fetch()
        Using db As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim comm As SqlClient.SqlCommand = db.CreateCommand
            comm.CommandText = "Select SendTurnover, DashboardRESTUrl from dashboard"
            db.Open()
            Dim reader As SqlClient.SqlDataReader = comm.ExecuteReader()
            If reader.Read Then
                If (reader.IsDBNull(0)) Then
                    SendTurnover = False
                Else
                    SendTurnover = reader.GetBoolean(0)
                End If
                If (reader.IsDBNull(1)) Then
                    DashboardRESTUrl = String.Empty
                Else
                    DashboardRESTUrl = reader.GetString(1)
                End If
            End If
            reader.Close()
            db.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The update touches every row of the settings table; a row is inserted only when it affected
    ''' none, so afterwards at least one row holds these values.
    ''' </summary>
    Public Sub Save()
        Using db As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim comm As SqlClient.SqlCommand = db.CreateCommand
            comm.Parameters.AddWithValue("SendTurnover", SendTurnover)
            comm.Parameters.AddWithValue("DashboardRESTUrl", DashboardRESTUrl)
            comm.CommandText = "update dashboard set SendTurnover=@SendTurnover, DashboardRESTUrl=@DashboardRESTUrl"
            db.Open()
            If comm.ExecuteNonQuery = 0 Then
                comm.CommandText = "insert into dashboard (SendTurnover, DashboardRESTUrl) values (@SendTurnover, @DashboardRESTUrl)"
                comm.ExecuteNonQuery()
            End If
            db.Close()
        End Using
    End Sub

#Disable Warning BC42019 ' Operanddatatype Object kan ikke konverteres til Boolean.
    ''' <summary>
    ''' Minutes between timer ticks; RunTimer multiplies by 60000, so 5 gives a 300000 ms interval.
    ''' It must be positive by the time the timer is built, because System.Timers.Timer rejects a
    ''' zero interval.
    ''' </summary>
    Private Shared mInterval As Integer
    ''' <summary>
    ''' One worker is reused for every run, so at most one Updater pass runs at a time.
    ''' </summary>
    Private Shared mWorker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Created by the first queued change, not by Activate.
    ''' </summary>
    Private Shared mTimer As System.Timers.Timer
    ''' <summary>
    ''' Connection string captured by Activate and shared by queueing and sending; empty while
    ''' inactive.
    ''' </summary>
    Private Shared mDatabase As String
    Private Shared mDashboardRESTUrl As String

    ''' <summary>
    ''' Resets everything, then reads the settings row with its own connection. Any database error
    ''' is swallowed and leaves sending off. Only when SendTurnover is True are the order events
    ''' hooked and the interval stored; nothing is sent until the first order change starts the
    ''' timer.
    ''' </summary>
    Public Shared Sub Activate(Interval As Integer)
        ' Unhooking first means a repeated Activate never leaves the handlers attached twice, and
        ' a running timer and worker are stopped before the settings are read again.
        Deactivate()
        Dim SendTurnover As Boolean = False
        ' Stored before the read so queue and worker use this connection string; cleared again
        ' below when sending is off.
        mDatabase = Database.CurrentDatabase
        Try
            Using db As New SqlClient.SqlConnection(mDatabase)
                Dim comm As SqlClient.SqlCommand = db.CreateCommand
                comm.CommandText = "Select SendTurnover, DashboardRESTUrl from dashboard"
                db.Open()
                Dim reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                If reader.Read Then
                    If reader.IsDBNull(0) Then
                        SendTurnover = False
                    Else
                        SendTurnover = reader.GetBoolean(0)
                    End If
                    If reader.IsDBNull(1) Then
                        mDashboardRESTUrl = String.Empty
                    Else
                        mDashboardRESTUrl = reader.GetString(1)
                    End If
                End If
                reader.Close()
                db.Close()
            End Using
        Catch ex As Exception

        End Try
        If SendTurnover Then
            AddHandler Order.SharedDelete, AddressOf UpdateDashboardDelete
            AddHandler Order.SharedSaved, AddressOf UpdateDashboardSave
            mInterval = Interval
        Else
            mDatabase = String.Empty
            mDashboardRESTUrl = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' RemoveHandler for a handler that is not attached does nothing, so this can run before any
    ''' Activate. The connection string and URL are cleared only after the timer and worker are
    ''' stopped.
    ''' </summary>
    Public Shared Sub Deactivate()
        RemoveHandler Order.SharedDelete, AddressOf UpdateDashboardDelete
        RemoveHandler Order.SharedSaved, AddressOf UpdateDashboardSave
        StopTimer()
        StopUpdater()
        mDatabase = String.Empty
        mDashboardRESTUrl = String.Empty
    End Sub

    ''' <summary>
    ''' Queues the day of a saved order under its type code: 1 cash, 2 credit, 3 webshop. When
    ''' GetInitialOrderDate falls on a different day than OrderDate, both days are queued so the
    ''' totals of each are recomputed. Other order types queue nothing but still reach RunTimer.
    ''' </summary>
    Public Shared Sub UpdateDashboardSave(sender As Object, e As SavedEventArgs)
        If TypeOf sender Is Order Then
            Dim ord As Order = DirectCast(sender, Order)
            Select Case ord.OrderType
                Case OrderType.Cash
                    AddToDashboardQueue(1, ord.OrderDate.Date)
                    If ord.GetInitialOrderDate.Date <> ord.OrderDate.Date Then
                        AddToDashboardQueue(1, ord.GetInitialOrderDate.Date)
                    End If
                Case OrderType.Credit
                    AddToDashboardQueue(2, ord.OrderDate.Date)
                    If ord.GetInitialOrderDate.Date <> ord.OrderDate.Date Then
                        AddToDashboardQueue(2, ord.GetInitialOrderDate.Date)
                    End If
                Case OrderType.Webshop
                    AddToDashboardQueue(3, ord.OrderDate.Date)
                    If ord.GetInitialOrderDate.Date <> ord.OrderDate.Date Then
                        AddToDashboardQueue(3, ord.GetInitialOrderDate.Date)
                    End If
            End Select
            RunTimer()
        End If
    End Sub

    ''' <summary>
    ''' For a deleted order only the day from GetInitialOrderDate is queued under its type code.
    ''' </summary>
    Public Shared Sub UpdateDashboardDelete(sender As Object, e As DeletedEventArgs)
        If TypeOf sender Is Order Then
            Dim ord As Order = DirectCast(sender, Order)
            Select Case ord.OrderType
                Case OrderType.Cash
                    AddToDashboardQueue(1, ord.GetInitialOrderDate.Date)
                Case OrderType.Credit
                    AddToDashboardQueue(2, ord.GetInitialOrderDate.Date)
                Case OrderType.Webshop
                    AddToDashboardQueue(3, ord.GetInitialOrderDate.Date)
            End Select
            RunTimer()
        End If
    End Sub

    ''' <summary>
    ''' The (order type, day) pair acts as the key. An existing row gets its returnmessage reset to
    ''' NULL, which makes a row that failed earlier pending again; only when no row was updated is a
    ''' new one inserted. Every failure, including an empty connection string after Deactivate, is
    ''' swallowed, so a queue error never reaches the order save.
    ''' </summary>
    Public Shared Sub AddToDashboardQueue(orderType As Integer, dateTime As Date)
        Try
            Using db As New SqlClient.SqlConnection(mDatabase)
                Dim comm As SqlClient.SqlCommand = db.CreateCommand
                ' readpast skips a row the worker holds locked while sending it. The update then
                ' affects nothing and a second row is inserted, so the day is sent again after the
                ' current send, with the change included.
                comm.CommandText = "update dashboardqueue set returnmessage=null " &
                        "from dashboardqueue with (updlock, readpast) " &
                        "where ordertype=@ordertype and datetime=@datetime"
                comm.Parameters.AddWithValue("ordertype", orderType)
                comm.Parameters.AddWithValue("datetime", dateTime)
                db.Open()
                If comm.ExecuteNonQuery = 0 Then
                    comm.CommandText = "Insert into dashboardqueue (ordertype,datetime) values (@ordertype, @datetime)"
                    comm.ExecuteNonQuery()
                End If
                db.Close()

            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The first call creates the repeating timer and runs the updater at once, so the first queued
    ''' change is sent without waiting a full interval. Later calls only restart a stopped timer; a
    ''' running one keeps its schedule.
    ''' </summary>
    Private Shared Sub RunTimer()
        If mTimer Is Nothing Then
            mTimer = New System.Timers.Timer(mInterval * 60000)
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
    ''' Runs on a thread-pool thread at every interval while the timer lives; each tick only tries
    ''' to start the worker.
    ''' </summary>
    Private Shared Sub mTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        RunUpdater()
    End Sub

    ''' <summary>
    ''' Dropping the reference makes the next RunTimer build a new timer with the current mInterval
    ''' and send at once.
    ''' </summary>
    Private Shared Sub StopTimer()
        If mTimer IsNot Nothing Then
            mTimer.Stop()
            mTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A tick that comes while a pass is still running is skipped. The running pass keeps looping
    ''' until no pending row is left, so changes queued in the meantime are still picked up.
    ''' </summary>
    Private Shared Sub RunUpdater()
        If mWorker Is Nothing Then
            mWorker = New System.ComponentModel.BackgroundWorker()
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf Updater
        End If
        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' CancelAsync only sets a flag. A running Updater sees it at the start of its next loop
    ''' iteration, so the row being sent is finished first; the worker is released without waiting
    ''' for that.
    ''' </summary>
    Private Shared Sub StopUpdater()
        If mWorker IsNot Nothing Then
            mWorker.CancelAsync()
            mWorker.Dispose()
            mWorker = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Works through the queue one row per transaction until no pending row is left or cancellation
    ''' is requested. A row is pending while its returnmessage is NULL. updlock keeps the taken row
    ''' locked until commit, and readpast lets other statements skip it instead of waiting.
    ''' </summary>
    Private Shared Sub Updater(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim bw As System.ComponentModel.BackgroundWorker = DirectCast(sender, System.ComponentModel.BackgroundWorker)

        ' The sender is a BackgroundWorker object you can query with this: bw.CancellationPending
        If bw.CancellationPending Then
            ' Makes sure e.cancel is set to True by the assignment below
            e.Cancel = True
        Else
            Using db As New SqlClient.SqlConnection(mDatabase)
                Dim comm As SqlClient.SqlCommand
                db.Open()
                ' The loop ends when the select finds nothing; an empty text from UpdateDashboard
                ' counts as success and any other text as failure.
                Dim doIt As Boolean = True
                While doIt
                    If bw.CancellationPending Then
                        e.Cancel = True
                        Return
                    End If
                    ' A new transaction and command in each iteration; rebuilding the command
                    ' keeps the message parameter below from being added twice.
                    Dim transaction As SqlClient.SqlTransaction = db.BeginTransaction()
                    comm = db.CreateCommand
                    comm.Transaction = transaction
                    ' Top 1 with no order by takes any pending row. Rows that already hold a
                    ' message are left out, so a failed day is sent again only after
                    ' AddToDashboardQueue resets it.
                    comm.CommandText = "Select top 1 dashboardqueueid, ordertype, datetime from dashboardqueue with (updlock, readpast) where returnmessage is null "
                    Dim reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                    doIt = reader.Read
                    If doIt Then
                        Dim queueId As Integer = reader.GetInt32(0)
                        Dim orderType As Integer = reader.GetInt32(1)
                        Dim dateTime As Date = reader.GetDateTime(2)
                        ' The reader must be closed before the same command runs the update or
                        ' delete on this connection.
                        reader.Close()
                        Dim message As String
                        Select Case orderType
                            Case 1
                                message = UpdateDashboard(orderType, dateTime)
                            Case 2
                                message = UpdateDashboard(orderType, dateTime)
                            Case 3
                                message = UpdateDashboard(orderType, dateTime)
                            ' An unknown code gets a fixed text instead of being deleted, so the
                            ' row stays in the table but is not taken again.
                            Case Else
                                message = "Ukjent oppdateringstype"
                        End Select
                        ' On failure the text is kept on the row; on success the row is removed,
                        ' and the commit releases the lock. If UpdateDashboard throws, the pass
                        ' ends without a commit, the transaction is rolled back when the
                        ' connection closes, and the row stays pending for the next tick.
                        If message <> String.Empty Then
                            comm.Parameters.AddWithValue("message", message)
                            comm.CommandText = "update dashboardqueue set returnmessage=@message where dashboardqueueid=" & queueId
                            comm.ExecuteNonQuery()
                        Else
                            comm.CommandText = "delete from dashboardqueue where dashboardqueueid=" & queueId
                            comm.ExecuteNonQuery()
                        End If
                        transaction.Commit()
                    Else
                        ' No pending row is left, so doIt is False and the loop ends.
                        reader.Close()
                    End If
                End While
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string only when every configured target accepted the day. With a REST URL
    ''' the service client is called first and REST only after it succeeds. A service failure
    ''' returns its text without posting JSON, and once that row is queued again both are sent
    ''' again.
    ''' </summary>
    Private Shared Function UpdateDashboard(orderType As Integer, datetime As Date) As String
        If Not String.IsNullOrEmpty(mDashboardRESTUrl) Then
            Dim result As String = SendToAltalio(orderType, datetime)
            If Not String.IsNullOrEmpty(result) Then
                Return result
            End If
            Return SendToREST(orderType, datetime, mDashboardRESTUrl)
        Else
            Return SendToAltalio(orderType, datetime)
        End If
    End Function

    ''' <summary>
    ''' Reports one order type's figures for the day through the dashboard service client's
    ''' ReportTurnover and returns its reply, which Updater treats as an error text when not empty.
    ''' Each query sums order lines with linetype below 2 on orders dated within the day. It leaves
    ''' out articles and customers whose ExcludeTurnover is set; NULLs from the left joins count as
    ''' not excluded.
    ''' </summary>
    Private Shared Function SendToAltalio(orderType As Integer, datetime As Date) As String
        Using db As New SqlClient.SqlConnection(mDatabase)
            Using comm As SqlClient.SqlCommand = db.CreateCommand
                comm.CommandText = "Select LicenceNo from setup"
                Dim licenceNo As Integer
                db.Open()
                ' The first setup row's LicenceNo identifies the store in every report.
                licenceNo = CInt(comm.ExecuteScalar())
                comm.Parameters.AddWithValue("FromDate", datetime)
                ' These parameters stay on the command and serve every query below. datetime is a
                ' date at midnight, so the range runs from 00:00 through 23:59 of that day.
                comm.Parameters.AddWithValue("ToDate", datetime.AddDays(1).AddMinutes(-1))
                Dim result As String = String.Empty
                Dim service As New no.galderel.dashboard.Dashboard
                Select Case orderType
                    Case 1
                        ' Columns: 0 NetAmount minus cost times count, 1 Count times GrossPrice
                        ' minus GrossAmount, 2 GrossAmount, 3 distinct orders, 4 lines, 5
                        ' quantity, 6 NetAmount. ReportTurnover receives them in the order 2, 1,
                        ' 0, 3, 4, 5, 6. Cash orders are not filtered by the order template's
                        ' ExcludeTurnover flag, unlike types 2 and 3.
                        comm.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0)" &
                            " from orderlines" &
                            " inner join orders on orderlines.orderid=orders.orderid" &
                            " left join articles on articles.articleid=orderlines.articleid" &
                            " left join customers on customers.customerid=orders.customerid" &
                            " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                            " where Orders.OrderType=1 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                            "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                            " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)"
                        Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                            If reader.Read Then
                                ' An aggregate without group by always returns one row, so Read
                                ' succeeds even on a day with no sales and zeros are reported.
                                ' CInt rounds the quantity sum to the nearest integer with ties to
                                ' even: 2.5 becomes 2 and 3.5 becomes 4.
                                result = service.ReportTurnover(licenceNo, datetime, orderType, reader.GetDecimal(2), reader.GetDecimal(1), reader.GetDecimal(0), reader.GetInt32(3), reader.GetInt32(4), CInt(reader.GetDecimal(5)), reader.GetDecimal(6), False)
                            End If
                        End Using
                    ' Credit orders are reported in two calls. The first covers invoice numbers
                    ' above 0 with the last argument False, the second covers those with no
                    ' invoice number with it True. A reply that is not blank from the first call
                    ' returns at once, so the second part is sent only after the first succeeded.
                    Case 2
                        comm.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0)" &
                            " from orderlines" &
                            " inner join orders on orderlines.orderid=orders.orderid" &
                            " left join articles on articles.articleid=orderlines.articleid" &
                            " left join customers on customers.customerid=orders.customerid" &
                            " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                            " where Orders.OrderType=2 and Orders.InvoiceNo>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                            "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                            " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)" &
                            " and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                            If reader.Read Then
                                result = service.ReportTurnover(licenceNo, datetime, orderType, reader.GetDecimal(2), reader.GetDecimal(1), reader.GetDecimal(0), reader.GetInt32(3), reader.GetInt32(4), CInt(reader.GetDecimal(5)), reader.GetDecimal(6), False)
                                If Not String.IsNullOrWhiteSpace(result) Then
                                    Return result
                                End If
                            End If
                        End Using
                        comm.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0)" &
                            " from orderlines" &
                            " inner join orders on orderlines.orderid=orders.orderid" &
                            " left join articles on articles.articleid=orderlines.articleid" &
                            " left join customers on customers.customerid=orders.customerid" &
                            " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                            " where Orders.OrderType=2 and (Orders.InvoiceNo is null or Orders.InvoiceNo=0) and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                            "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                            " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)" &
                            " and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                            If reader.Read Then
                                result = service.ReportTurnover(licenceNo, datetime, orderType, reader.GetDecimal(2), reader.GetDecimal(1), reader.GetDecimal(0), reader.GetInt32(3), reader.GetInt32(4), CInt(reader.GetDecimal(5)), reader.GetDecimal(6), True)
                            End If
                        End Using
                    Case 3
                        comm.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.Count*orderlines.GrossPrice-orderlines.GrossAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid), count(orderlines.orderlineid), isnull(sum(orderlines.[count]),0), isnull(sum(orderlines.NetAmount),0)" &
                            " from orderlines" &
                            " inner join orders on orderlines.orderid=orders.orderid" &
                            " left join articles on articles.articleid=orderlines.articleid" &
                            " left join customers on customers.customerid=orders.customerid" &
                            " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                            " where Orders.OrderType=3 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                            "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                            " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)" &
                            " and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
                        Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                            If reader.Read Then
                                result = service.ReportTurnover(licenceNo, datetime, orderType, reader.GetDecimal(2), reader.GetDecimal(1), reader.GetDecimal(0), reader.GetInt32(3), reader.GetInt32(4), CInt(reader.GetDecimal(5)), reader.GetDecimal(6), False)
                            End If
                        End Using
                End Select
                ' Stays empty for an order type outside 1 to 3.
                Return result
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Builds one RevioData for the whole day and posts it as JSON to Url. The queries take every
    ''' order type above 0, not just orderType, so the payload is the same whichever type queued the
    ''' day; type 1 orders skip the order template flag. The trimmed response body is returned, so
    ''' the endpoint must answer with an empty body for the row to count as sent.
    ''' </summary>
    Private Shared Function SendToREST(orderType As Integer, datetime As Date, Url As String) As String
        Dim status As String
        Dim data As New RevioData()
        Using db As New SqlClient.SqlConnection(mDatabase)
            Dim comm As SqlClient.SqlCommand = db.CreateCommand
            comm.CommandText = "Select LicenceNo, Name from setup"
            db.Open()
            Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                If reader.Read Then
                    ' LicenceNo is read as a string here and converted with CInt. A value that is
                    ' not numeric throws outside any Try and ends the worker pass.
                    data.ButikkID = CInt(reader.GetString(0))
                    data.ButikkNavn = reader.GetString(1)
                End If
            End Using
            comm.CommandText = "Select isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.NetAmount),0), isnull(sum(orderlines.GrossAmount),0), count(distinct orders.orderid)" &
                " from orderlines" &
                " inner join orders on orderlines.orderid=orders.orderid" &
                " left join articles on articles.articleid=orderlines.articleid" &
                " left join customers on customers.customerid=orders.customerid" &
                " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                " where Orders.OrderType>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)" &
                " and (Orders.OrderType=1 or ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)"
            ' Added after the first query text is set but before it runs; they also serve the
            ' three queries that follow.
            comm.Parameters.AddWithValue("FromDate", datetime)
            comm.Parameters.AddWithValue("ToDate", datetime.AddDays(1).AddMinutes(-1))
            Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                If reader.Read Then
                    ' Dato is CStr of the date, so its text follows the current culture; IsoDato
                    ' carries the same value as a date, which Json.NET writes in ISO 8601.
                    ' AntallKunder receives the count of distinct orders.
                    data.Dato = CStr(datetime)
                    data.IsoDato = datetime
                    data.BFKroner = reader.GetDecimal(0)
                    data.OmsetningEksMva = reader.GetDecimal(1)
                    data.OmsetningInklMva = reader.GetDecimal(2)
                    data.AntallKunder = reader.GetInt32(3)
                End If
            End Using
            ' One row per VAT percentage with net and gross sums, each becoming an OmsetningPrSats
            ' entry for the whole day.
            comm.CommandText = "Select isnull(sum(orderlines.NetAmount),0), isnull(sum(orderlines.GrossAmount),0), OrderLines.VatPercentage" &
                " from orderlines" &
                " inner join orders on orderlines.orderid=orders.orderid" &
                " left join articles on articles.articleid=orderlines.articleid" &
                " left join customers on customers.customerid=orders.customerid" &
                " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                " where Orders.OrderType>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)" &
                " and (Orders.OrderType=1 or ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)" &
                " group by OrderLines.VatPercentage"
            Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                While reader.Read
                    Dim mvaLine As New RevioMvaData
                    mvaLine.OmsetningEksMva = reader.GetDecimal(0)
                    mvaLine.OmsetningInklMva = reader.GetDecimal(1)
                    mvaLine.MvaSats = reader.GetDecimal(2)
                    data.OmsetningPrSats.Add(mvaLine)
                End While
            End Using
            ' Grouped by article, main group and VAT percentage and sorted by article number, so
            ' all rows of one article come together; the loop below depends on that order to merge
            ' them.
            comm.CommandText = "Select articles.articleno, articles.name, isnull(sum(orderlines.NetAmount-orderlines.cost*orderlines.count),0), isnull(sum(orderlines.NetAmount),0), isnull(sum(orderlines.GrossAmount),0), isnull(sum(orderlines.[count]),0), Maingroups.Name, MainGroups.MainGroupNo, OrderLines.VatPercentage" &
                " from orderlines" &
                " inner join orders on orderlines.orderid=orders.orderid" &
                " left join articles on articles.articleid=orderlines.articleid" &
                " left join MainGroups on MainGroups.MainGroupId=Articles.MainGroupId" &
                " left join customers on customers.customerid=orders.customerid" &
                " left join ordertemplates on ordertemplates.ordertemplateid=orders.ordertemplateid" &
                " where Orders.OrderType>0 and orders.OrderDate>=@FromDate and orders.OrderDate<=@ToDate and orderlines.linetype<2 " &
                "and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0)" &
                " and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0)" &
                " and (Orders.OrderType=1 or ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)" &
                " group by articles.articleno, articles.name, MainGroups.Name, MainGroups.MainGroupNo, OrderLines.VatPercentage" &
                " order by articles.articleno"
            Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                Dim varer As New List(Of RevioArticleData)
                Dim vare As New RevioArticleData()
                While reader.Read
                    ' A row with the same article number as the previous one adds to that article.
                    ' An article sold at two VAT rates gives two rows, which become one entry
                    ' whose sums and quantity cover both rows and whose OmsetningPrSats holds two
                    ' lines.
                    If vare.VareNummer = reader.GetString(0) Then
                        vare.BFKroner += reader.GetDecimal(2) 'Bruttofortjeneste
                        vare.EksMva += reader.GetDecimal(3) 'Eks mva
                        vare.InkMva += +reader.GetDecimal(4) 'Inkl mva
                        ' The quantity is added as a decimal and then rounded by CInt, so any
                        ' fraction is rounded at each addition.
                        vare.Antall = CInt(vare.Antall + reader.GetDecimal(5))
                    Else
                        vare = New RevioArticleData
                        vare.VareNummer = reader.GetString(0)
                        vare.Navn = reader.GetString(1)
                        vare.BFKroner = reader.GetDecimal(2) 'Bruttofortjeneste
                        vare.EksMva = reader.GetDecimal(3) 'Eks mva
                        vare.InkMva = reader.GetDecimal(4) 'Inkl mva
                        vare.Antall = CInt(reader.GetDecimal(5))
                        ' Main group columns are NULL for an article without a main group. VGNavn
                        ' then stays Nothing and is left out of the JSON, and VGNummer stays 0.
                        If Not reader.IsDBNull(6) Then
                            vare.VGNavn = reader.GetString(6)
                        End If
                        If Not reader.IsDBNull(7) Then
                            vare.VGNummer = reader.GetInt32(7)
                        End If
                        varer.Add(vare)
                    End If
                    ' Each row, merged or new, adds the VAT line of its own group to the current
                    ' article.
                    Dim mvaLine As New RevioMvaData
                    mvaLine.MvaSats = reader.GetDecimal(8)
                    mvaLine.OmsetningEksMva = reader.GetDecimal(3)
                    mvaLine.OmsetningInklMva = reader.GetDecimal(4)
                    vare.OmsetningPrSats.Add(mvaLine)
                End While
                reader.Close()
                data.Varer = varer.ToArray
            End Using
        End Using

        Try
            Dim request As Net.WebClient = New Net.WebClient
            Dim settings As New JsonSerializerSettings()
            ' Null fields are omitted rather than written as null.
            settings.NullValueHandling = NullValueHandling.Ignore
            Dim jsonString As String = JsonConvert.SerializeObject(data, settings)
            request.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
            request.Encoding = Encoding.UTF8
            Dim postResponse As String
            Try
                ' UploadString sends the body with POST and returns the response body.
                postResponse = request.UploadString(Url, jsonString)
            Catch wex As Net.WebException
                Dim message As String = Nothing
                If wex.Response IsNot Nothing Then
                    Dim responseStream As IO.Stream = wex.Response.GetResponseStream()
                    If responseStream IsNot Nothing Then
                        Dim reader As New IO.StreamReader(responseStream)
                        message &= vbCrLf & reader.ReadToEnd()
                        Return message
                    End If
                End If
                Return wex.Message
            Catch ex As Exception
                Return ex.Message
            End Try

            ' Because of the trim, a reply of only whitespace counts as success in Updater.
            status = postResponse.Trim()
        Catch ex As Exception
            ' Reached when building or serializing the request fails before anything is posted;
            ' the message becomes the row's stored text.
            status = ex.Message
        End Try
        Return status
    End Function

#Enable Warning BC42019 ' Operanddatatype Object kan ikke konverteres til Boolean.

End Class
