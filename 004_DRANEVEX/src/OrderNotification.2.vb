' Sends saved orders as JSON to external HTTP endpoints, one per configured notification program,
' using the OrderNotificationQueue table as a durable work list. Activate loads the programs into
' a shared dictionary and subscribes to the shared order-saved event. SaveHandler queues each
' order whose program filter accepts it, then starts a single background worker. The worker drains
' the table one row at a time inside a transaction, converts the order into the nested classes at
' the end of this file, posts it, and stores the status. A 5xx reply makes a one-shot timer start
' the worker again five minutes later.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel
Imports System.Timers
Imports MobilePayment
Imports RestSharp
Imports System.IO
Imports System.Text

Public Class OrderNotification

    ''' <summary>
    ''' One worker is shared by all callers. RunUpdater creates it on first use and then reuses it,
    ''' and its IsBusy check keeps to one queue drain at a time.
    ''' </summary>
    Private Shared mWorker As BackgroundWorker
    ''' <summary>
    ''' Programs keyed by their ID. Activate fills the dictionary and Deactivate clears it. The
    ''' event handlers read it on the caller's thread and the worker reads it on its own thread. A
    ''' duplicate ID from GetList would make Add throw.
    ''' </summary>
    Private Shared mPrograms As New Dictionary(Of Integer, OrderNotificationProgram)

    ''' <summary>
    ''' Deactivate runs first so that a repeated Activate neither adds keys twice nor attaches the
    ''' handler twice. RunUpdater runs even with no programs, so leftover rows are processed: with
    ''' an empty dictionary, UploadOrder answers 200 for each row and the row is marked done.
    ''' </summary>
    Public Shared Sub Activate()
        Deactivate()
        For Each prog In OrderNotificationProgram.GetList("")
            mPrograms.Add(prog.ID, prog)
        Next
        If mPrograms.Count > 0 Then
            AddHandler DRANEVEX.Order.SharedSaved, AddressOf SaveHandler
        End If
        RunUpdater()
    End Sub

    ''' <summary>
    ''' Cancellation is cooperative. The worker checks it only before taking the next row, so an
    ''' upload already in progress still finishes. RemoveHandler does nothing if the handler was
    ''' never attached.
    ''' </summary>
    Public Shared Sub Deactivate()
        If mWorker IsNot Nothing Then
            mWorker.CancelAsync()
        End If
        mPrograms.Clear()
        RemoveHandler DRANEVEX.Order.SharedSaved, AddressOf SaveHandler
    End Sub

    ''' <summary>
    ''' Each program is tried on its own. If one filter or queue insert throws, the remaining
    ''' programs still run, and the error is mailed to that program's address. The worker starts
    ''' only if at least one row was queued or reset.
    ''' </summary>
    Public Shared Sub SaveHandler(sender As Object, e As SavedEventArgs)
        Dim savedOrder = TryCast(sender, DRANEVEX.Order)
        If savedOrder IsNot Nothing Then
            Dim ok As Boolean = False
            For Each prog In mPrograms.Values
                Try
                    If prog.VerifyFilter(savedOrder) Then
                        AddToQueue(savedOrder.ID, prog.ID)
                        ok = True
                    End If
                Catch ex As Exception
                    SendEmailAsync(prog.Email, $"Kunne ikke legge ordre {savedOrder.ID} i køen for program {prog.Name} pga feilmelding: {ex.Message}")
                End Try
            Next
            If ok Then
                RunUpdater()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends without waiting. The result object keeps the address and message so the completion
    ''' callback can write them to the log. The subject line contains the licence number and name
    ''' from Setup.
    ''' </summary>
    Private Shared Sub SendEmailAsync(emailAddress As String, message As String)
        Dim mail As New Email
        Dim asyncResult As New SendEmailAsyncResult With {.Email = emailAddress, .Message = message}
        AddHandler mail.SendEmailAsyncResult, AddressOf asyncResult.SendCompleted
        mail.SendEmailAsync(False, Setup.SharedLicenceNo, emailAddress, "Galderel", emailAddress, $"Galderel ordrebeskjed feil for lisens {Setup.SharedLicenceNo} - {Setup.SharedName}", message, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Holds the context of one send for its completion handler, which takes the address and
    ''' message from these fields.
    ''' </summary>
    Private Class SendEmailAsyncResult

        Public Email As String
        Public Message As String

        ''' <summary>
        ''' Appends to a text file in the application's startup folder when the send was cancelled
        ''' or EmailResult holds text. A blank EmailResult counts as success and writes nothing.
        ''' </summary>
        Public Sub SendCompleted(sender As Object, e As PELLANOR.Email.SendEmailAsyncResultEventArgs)
            If e.Cancelled Then
                File.AppendAllText(Path.Combine(Application.StartupPath, "OrderNorificationErrors.txt"), $"Ordernotification email to {Email} was cancelled: {Message}")
            ElseIf Not String.IsNullOrWhiteSpace(e.EmailResult) Then
                File.AppendAllText(Path.Combine(Application.StartupPath, "OrderNorificationErrors.txt"), $"Ordernotification email to {Email} with message ""{Message}"" failed with error: {e.EmailResult}")
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Works like SaveHandler, but without the per-program Try, so an exception from a filter or a
    ''' queue write reaches the code that raised the event.
    ''' </summary>
    Public Shared Sub DeleteHandler(sender As Object, e As DeletedEventArgs)
        Dim deletedOrder = TryCast(sender, DRANEVEX.Order)
        If deletedOrder IsNot Nothing Then
            Dim ok As Boolean = False
            For Each prog In mPrograms.Values
                If prog.VerifyFilter(deletedOrder) Then
                    AddToQueue(deletedOrder.ID, prog.ID)
                    ok = True
                End If
            Next
            If ok Then
                RunUpdater()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues one order and program pair, or re-arms it. The update finds a pending row (OkTime
    ''' null) and clears its message and retry time, which makes the worker's select eligible for it
    ''' at once. Completed rows are not touched, so a save after a successful send adds a new row.
    ''' Because of readpast, a row the worker has locked is skipped, the update counts zero, and a
    ''' second row is inserted, so the order is sent again after the send in progress.
    ''' </summary>
    Private Shared Sub AddToQueue(orderId As Integer, programId As Integer)
        Using con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand = con.CreateCommand
            cmd.CommandText = "update OrderNotificationQueue set returnmessage=null, retrytime=null from OrderNotificationQueue with (updlock, readpast) where OrderId=@OrderId and ProgramId=@ProgramId and OkTime is null"
            cmd.Parameters.Add("OrderId", SqlDbType.Int).Value = orderId
            cmd.Parameters.Add("ProgramId", SqlDbType.Int).Value = programId
            con.Open()
            ' ExecuteNonQuery returns the number of rows the update changed. Zero means no pending
            ' row was free, so one is inserted.
            If cmd.ExecuteNonQuery = 0 Then
                cmd.CommandText = "Insert into OrderNotificationQueue (OrderId,ProgramId) values (@OrderId, @ProgramId)"
                cmd.ExecuteNonQuery()
            End If
            con.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Creates the worker and attaches its handlers once. Later calls only start it when it is
    ''' idle. A call made while it is busy can be ignored, because the running drain keeps selecting
    ''' until no eligible row is left and so picks up rows queued in the meantime.
    ''' </summary>
    Public Shared Sub RunUpdater()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf ProcessQueue
            AddHandler mWorker.RunWorkerCompleted, AddressOf ProcessQueueComplete
        End If
        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Decides whether to schedule another run. A cancelled run schedules nothing. An unhandled
    ''' error waits 300000 ms, which is 5 minutes. An integer result counts minutes, so the worker's
    ''' 5 becomes 5 × 60000 = 300000 ms. When the queue drains with no error and no result, nothing
    ''' is scheduled and the next run comes from a save.
    ''' </summary>
    Private Shared Sub ProcessQueueComplete(sender As Object, e As RunWorkerCompletedEventArgs)
        If Not e.Cancelled Then
            If e.Error IsNot Nothing Then
                Dim t As New Timer(300000)
                ' The Elapsed handlers run in the order they were added, so RunUpdater starts
                ' before the timer is closed.
                AddHandler t.Elapsed, Sub()
                                          RunUpdater()
                                      End Sub
                ' obj is the timer that raised the event. Close releases it after its one firing,
                ' since AutoReset is False.
                AddHandler t.Elapsed, Sub(obj, args)
                                          If obj IsNot Nothing Then
                                              obj.Close()
                                          End If
                                      End Sub
                t.AutoReset = False
                t.Start()
            ElseIf e.Result IsNot Nothing AndAlso TypeOf e.Result Is Integer Then
                Dim t As New Timer(DirectCast(e.Result, Integer) * 60000)
                AddHandler t.Elapsed, Sub()
                                          RunUpdater()
                                      End Sub
                AddHandler t.Elapsed, Sub(obj, args)
                                          If obj IsNot Nothing Then
                                              obj.Close()
                                          End If
                                      End Sub
                t.AutoReset = False
                t.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses one connection for the whole drain and a new transaction and command for each row.
    ''' updlock with readpast lets another processor on the same database skip the row locked here.
    ''' The lock is held through the HTTP call until Commit. When no row is found, the loop ends,
    ''' and the last transaction is never committed; it ends when the Using block disposes the
    ''' connection.
    ''' </summary>
    Private Shared Sub ProcessQueue(sender As Object, e As DoWorkEventArgs)
        Dim w = CType(sender, BackgroundWorker)
        Using con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            con.Open()
            Dim ok As Boolean = True
            While ok
                ' Cancellation is checked only here, between rows.
                If w.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
                Dim trans = con.BeginTransaction
                Dim cmd = con.CreateCommand
                cmd.Transaction = trans
                ' A row is eligible when it is not done and has either no message yet (new or
                ' reset by AddToQueue) or a retry time that has passed. A row that has a message
                ' but no retry time is never picked again until a later save resets it.
                cmd.CommandText = "Select top 1 OrderNotificationQueueId, OrderId, ProgramId from OrderNotificationQueue with (updlock, readpast) where OkTime is null and (ReturnMessage is null or RetryTime<getdate())"
                Dim rdr = cmd.ExecuteReader
                ok = rdr.Read
                If ok Then
                    Dim queueId As Integer = rdr.GetInt32(0)
                    Dim orderId As Integer = rdr.GetInt32(1)
                    Dim programId As Integer = rdr.GetInt32(2)
                    ' The reader must be closed before the same command and connection run the
                    ' update.
                    rdr.Close()
                    Dim r = UploadOrder(orderId, programId)
                    ' The stored message is the status code and the body or error, joined by a
                    ' space. For example, a thrown exception gives "-1 " followed by its message.
                    cmd.Parameters.AddWithValue("message", r.Key & " " & r.Value)
                    ' A 2xx reply marks the row done. A status of 500 or more sets a retry five
                    ' minutes ahead and result 5, which stays set for the rest of this drain.
                    ' Anything else is recorded with no retry: a 4xx, the -1 from a caught
                    ' exception, or 0 when RestSharp got no response. Example: a 503 reply gives
                    ' retrytime = now + 5 minutes.
                    If r.Key >= 200 AndAlso r.Key <= 299 Then
                        cmd.CommandText = "update OrderNotificationQueue set returnmessage=@message, OkTime=getdate() where OrderNotificationQueueId=" & queueId
                    ElseIf r.Key >= 500 Then
                        cmd.CommandText = "update OrderNotificationQueue set returnmessage=@message, retrytime=dateadd(minute, 5, getdate()) where OrderNotificationQueueId=" & queueId
                        e.Result = 5
                    Else
                        cmd.CommandText = "update OrderNotificationQueue set returnmessage=@message, retrytime=null where OrderNotificationQueueId=" & queueId
                    End If
                    cmd.ExecuteNonQuery()
                    trans.Commit()
                    ' Runs after each processed row, so old history is trimmed while the queue
                    ' drains.
                    CleanQueue(programId)
                Else
                    rdr.Close()
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Deletes completed rows whose OkTime is older than the retention of the program just
    ''' processed. The delete has no program filter, so that retention applies to every program's
    ''' rows. Example: with 30 days, rows finished more than 30 days ago are removed. Pending rows
    ''' have a null OkTime, which never compares as older, so they are kept. An unknown program uses
    ''' the retention of a new default instance.
    ''' </summary>
    Private Shared Sub CleanQueue(programId As Integer)
        Dim p As OrderNotificationProgram
        If Not mPrograms.TryGetValue(programId, p) Then
            p = New OrderNotificationProgram
        End If
        Using con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlClient.SqlCommand("Delete from OrderNotificationQueue where OkTime<@BeforeDate", con)
                cmd.Parameters.Add("BeforeDate", SqlDbType.DateTime).Value = Now.AddDays(-p.LogRetentionDays)
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A deleted program or a missing order returns 200, so the worker marks the row done instead
    ''' of retrying it forever. An order whose ID loads as 0 is treated as not found.
    ''' </summary>
    Private Shared Function UploadOrder(orderId As Integer, programId As Integer) As KeyValuePair(Of Integer, String)
        Dim p As OrderNotificationProgram
        If Not mPrograms.TryGetValue(programId, p) Then
            Return New KeyValuePair(Of Integer, String)(200, "Programmet var slettet")
        End If
        Dim sourceOrder As New DRANEVEX.Order(orderId)
        If sourceOrder.ID = 0 Then
            Return New KeyValuePair(Of Integer, String)(200, "Fant ikke ordren")
        End If
        Return UploadOrder(OrderNotification.Order.GetOrder(sourceOrder), p.Url, p.Headers)
    End Function

    ''' <summary>
    ''' Returns the HTTP status and the body. If a transport exception occurs, it returns the status
    ''' and the error message instead. Anything thrown while building or sending, such as invalid
    ''' base64 in the headers, becomes -1 with the exception's message.
    ''' </summary>
    Private Shared Function UploadOrder(order As Order, url As String, base64EncodedHeaders As String) As KeyValuePair(Of Integer, String)
        Try
            Dim c As New RestClient(url)
            c.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
            c.AddDefaultHeader("x-altalio-hash", CryptoTools.GetHash)
            Dim r As New RestRequest(Method.POST)
            ' Setting this serializer makes AddJsonBody use Newtonsoft with null values ignored,
            ' so the optional properties that GetOrder leaves unset are left out of the JSON.
            r.JsonSerializer = New NewtonsoftJsonDeserializer
            If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
                ' The program's extra headers are stored as base64 of UTF-8 text with one header
                ' per line.
                Dim headers As String = Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders))
                ' Splitting on CRLF before LF handles both kinds of line ending.
                For Each hdr In headers.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                    ' Splits at the first space only, and trailing colons are trimmed from the
                    ' name. For example, "Authorization: Bearer x" gives the name "Authorization"
                    ' and the value "Bearer x". A line with no space becomes a header with an
                    ' empty value.
                    Dim h = hdr.Split({" "c}, 2)
                    If h.Length > 1 Then
                        r.AddHeader(h(0).TrimEnd(":"c), h(1))
                    Else
                        r.AddHeader(h(0).TrimEnd(":"c), String.Empty)
                    End If
                Next
            End If
            r.AddJsonBody(order)
            ' Execute does not throw for HTTP error statuses. ErrorException is set only when the
            ' request itself failed.
            Dim res As IRestResponse = c.Execute(r)
            If res.ErrorException Is Nothing Then
                Return New KeyValuePair(Of Integer, String)(CInt(res.StatusCode), res.Content)
            Else
                Return New KeyValuePair(Of Integer, String)(CInt(res.StatusCode), res.ErrorMessage)
            End If
        Catch ex As Exception
            Return New KeyValuePair(Of Integer, String)(-1, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adapts Newtonsoft.Json to RestSharp's serializer and deserializer interfaces. Serialization
    ''' uses the settings below.
    ''' </summary>
    Private Class NewtonsoftJsonDeserializer
        Implements Deserializers.IDeserializer, Serializers.ISerializer

        ''' <summary>
        ''' Ignoring null values is what keeps unset optional fields out of the request body.
        ''' </summary>
        Property JsonSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}

        Public Property RootElement As String Implements Deserializers.IDeserializer.RootElement, Serializers.ISerializer.RootElement
        Public Property [Namespace] As String Implements Deserializers.IDeserializer.Namespace, Serializers.ISerializer.Namespace
        Public Property DateFormat As String Implements Deserializers.IDeserializer.DateFormat, Serializers.ISerializer.DateFormat
        Public Property ContentType As String = "application/json" Implements Serializers.ISerializer.ContentType

        Public Function Deserialize(Of T)(response As IRestResponse) As T Implements Deserializers.IDeserializer.Deserialize
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(response.Content)
        End Function

        Public Function Serialize(obj As Object) As String Implements Serializers.ISerializer.Serialize
            Return Newtonsoft.Json.JsonConvert.SerializeObject(obj, JsonSerializerSettings)
        End Function

    End Class

    ''' <summary>
    ''' The JSON shape sent to each endpoint. Customer, Employee and OrderLines are created with the
    ''' object, so they always appear in the JSON. Every other nested object stays null, and so is
    ''' left out, unless GetOrder fills it.
    ''' </summary>
    Public Class Order
        Public Property OrderId As Integer
        Public Property Customer As New Customer
        Public Property Employee As New Employee
        Public Property Department As Department
        Public Property OrderDate As DateTime
        Public Property DeliveryDate As Date?
        Public Property InvoiceDate As Date?
        Public Property InvoiceNo As Integer?
        Public Property KidCode As String
        Public Property Info As String
        Public Property Reference As String
        Public Property YourRef As String
        Public Property DeliveryInfo As DeliveryInfo
        Public Property OrderLines As New List(Of OrderLine)
        Public Property NetInvoiceFee As Decimal?
        Public Property GrossInvoiceFee As Decimal?
        Public Property ExternalRef As String
        Public Property ExternalLoyalty As String
        Public Property PosRegisterId As String
        Public Property EftposText As String
        Public Property CashPayments As List(Of CashPayment)
        Public Property OrderType As OrderType

        ''' <summary>
        ''' Copies a loaded order into the outgoing shape. Optional text is copied only when it is
        ''' not blank, so blank values stay null and are dropped from the JSON. Related records such
        ''' as groups, departments and the customer's employee are included only when their ID is
        ''' above 0. For example, a customer group ID of 0 leaves Group null and sends no Group key.
        ''' Group entries for the customer get only a Name, so their No stays 0.
        ''' </summary>
        Public Shared Function GetOrder(order As DRANEVEX.Order) As Order
            Dim no As New Order
            no.OrderId = order.ID
            no.Customer.No = order.Customer.CustomerNo
            no.Customer.Name = order.Customer.Name
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingAddress) Then
                no.Customer.Address = order.Customer.MailingAddress
            End If
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingAddress2) Then
                no.Customer.Address2 = order.Customer.MailingAddress2
            End If
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingZip) Then
                no.Customer.Zip = order.Customer.MailingZip
            End If
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingCity) Then
                no.Customer.City = order.Customer.MailingCity
            End If
            If Not String.IsNullOrWhiteSpace(order.Customer.Email) Then
                no.Customer.Email = order.Customer.Email
            End If
            If Not String.IsNullOrWhiteSpace(order.Customer.Telephone) Then
                no.Customer.Phone = order.Customer.Telephone
            End If
            ' The customer's Telephone goes to Phone and the customer's Phone goes to Phone2.
            If Not String.IsNullOrWhiteSpace(order.Customer.Phone) Then
                no.Customer.Phone2 = order.Customer.Phone
            End If
            If Not String.IsNullOrWhiteSpace(order.Customer.CompanyNo) Then
                no.Customer.CompanyNo = order.Customer.CompanyNo
            End If
            If order.Customer.CustomerGroup.ID > 0 Then
                no.Customer.Group = New Group
                no.Customer.Group.Name = order.Customer.CustomerGroup.Name
            End If
            If order.Customer.CustomerGroup2.ID > 0 Then
                no.Customer.Group2 = New Group
                no.Customer.Group2.Name = order.Customer.CustomerGroup2.Name
            End If
            If order.Customer.Employee.ID > 0 Then
                no.Customer.Employee = New Employee
                no.Customer.Employee.No = order.Customer.Employee.ID
                no.Customer.Employee.Name = order.Customer.Employee.Name
            End If

            no.Employee.No = order.Employee.ID
            no.Employee.Name = order.Employee.Name
            no.OrderDate = order.OrderDate
            no.DeliveryDate = order.DeliveryDate
            no.InvoiceDate = order.InvoiceDate
            ' An invoice number of 0 or less is left null.
            If order.InvoiceNo > 0 Then
                no.InvoiceNo = order.InvoiceNo
            End If
            If Not String.IsNullOrWhiteSpace(order.KidCode) Then
                no.KidCode = order.KidCode
            End If
            If Not String.IsNullOrWhiteSpace(order.Info) Then
                no.Info = order.Info
            End If
            If Not String.IsNullOrWhiteSpace(order.Reference) Then
                no.Reference = order.Reference
            End If
            If Not String.IsNullOrWhiteSpace(order.YourRef) Then
                no.YourRef = order.YourRef
            End If

            ' DeliveryInfo is created by the first non-blank delivery field. If every delivery
            ' field is blank, it stays null and is left out.
            If Not String.IsNullOrWhiteSpace(order.DeliveryName) Then
                If no.DeliveryInfo Is Nothing Then
                    no.DeliveryInfo = New DeliveryInfo
                End If
                no.DeliveryInfo.Name = order.DeliveryName
            End If

            If Not String.IsNullOrWhiteSpace(order.DeliveryAddress1) Then
                If no.DeliveryInfo Is Nothing Then
                    no.DeliveryInfo = New DeliveryInfo
                End If
                no.DeliveryInfo.Address = order.DeliveryAddress1
            End If

            If Not String.IsNullOrWhiteSpace(order.DeliveryAddress2) Then
                If no.DeliveryInfo Is Nothing Then
                    no.DeliveryInfo = New DeliveryInfo
                End If
                no.DeliveryInfo.Address2 = order.DeliveryAddress2
            End If

            If Not String.IsNullOrWhiteSpace(order.DeliveryZip) Then
                If no.DeliveryInfo Is Nothing Then
                    no.DeliveryInfo = New DeliveryInfo
                End If
                no.DeliveryInfo.Zip = order.DeliveryZip
            End If

            If Not String.IsNullOrWhiteSpace(order.DeliveryCity) Then
                If no.DeliveryInfo Is Nothing Then
                    no.DeliveryInfo = New DeliveryInfo
                End If
                no.DeliveryInfo.City = order.DeliveryCity
            End If

            If Not String.IsNullOrWhiteSpace(order.DeliveryPhone) Then
                If no.DeliveryInfo Is Nothing Then
                    no.DeliveryInfo = New DeliveryInfo
                End If
                no.DeliveryInfo.Phone = order.DeliveryPhone
            End If

            ' The gross fee is the net fee times one plus VAT percent over 100. For example, a net
            ' fee of 50 with 25 VAT gives 50 × 1.25 = 62.5. A zero fee leaves both fields null.
            If order.InvoiceFeeAmount <> 0 Then
                no.NetInvoiceFee = order.InvoiceFeeAmount
                no.GrossInvoiceFee = order.InvoiceFeeAmount * (1 + (order.InvoiceFeeVat / 100))
            End If
            If order.Department.ID > 0 Then
                no.Department = New Department
                no.Department.No = order.Department.DepartmentNo
                no.Department.Name = order.Department.Name
            End If
            If Not String.IsNullOrWhiteSpace(order.ExternalRef) Then
                no.ExternalRef = order.ExternalRef
            End If
            If Not String.IsNullOrWhiteSpace(order.ExternalLoyalty) Then
                no.ExternalLoyalty = order.ExternalLoyalty
            End If

            ' Built from the licence number and the SelviFenGroup ID joined by "-". For example,
            ' licence 1234 and group 3 give "1234-3".
            no.PosRegisterId = $"{Setup.SharedLicenceNo}-{order.SelviFenGroup.ID}"

            If Not String.IsNullOrWhiteSpace(order.RecieptText) Then
                no.EftposText = order.RecieptText
            End If

            ' A null or empty list of cash payments leaves the property null, so it is left out
            ' rather than sent as an empty array.
            If order.CashPayments IsNot Nothing AndAlso order.CashPayments.Count > 0 Then
                no.CashPayments = New List(Of CashPayment)
                For Each cp In order.CashPayments
                    no.CashPayments.Add(New CashPayment With {.Name = cp.Name, .Amount = cp.Amount, .Tip = cp.Tip})
                Next
            End If

            no.OrderType = order.OrderType

            ' Every order line is copied. Count becomes Quantity, and Price and Amount become
            ' GrossPrice and GrossAmount.
            For Each orl In order.OrderLines
                Dim l As New OrderLine
                l.CreatedDate = orl.OrderLineDate
                l.Article.No = orl.Article.ArticleNo
                l.Article.Name = orl.Article.Name

                If Not String.IsNullOrWhiteSpace(orl.Article.FirstEanNo) Then
                    l.Article.Gtin = orl.Article.FirstEanNo
                End If

                If Not String.IsNullOrWhiteSpace(orl.Article.ProducerArticleNo) Then
                    l.Article.ManufacturerArticleNo = orl.Article.ProducerArticleNo
                End If

                If Not String.IsNullOrWhiteSpace(orl.Article.NobbNo) Then
                    l.Article.NobbNo = orl.Article.NobbNo
                End If

                If Not String.IsNullOrWhiteSpace(orl.Article.SupplierArticleNo) Then
                    l.Article.SupplierArticleNo = orl.Article.SupplierArticleNo
                End If

                l.Article.NoDiscount = orl.Article.NoDiscount

                ' Variant details are sent only when the line has a size-color ID above 0, and
                ' size and color are each added only when their own ID is above 0.
                If orl.SizeColor.ID > 0 Then
                    l.SizeColor = New SizeColor
                    If orl.SizeColor.Size.ID > 0 Then
                        l.SizeColor.Size = New Size
                        l.SizeColor.Size.Name = orl.SizeColor.Size.Name
                        If Not String.IsNullOrWhiteSpace(orl.SizeColor.Size.Code) Then
                            l.SizeColor.Size.Code = orl.SizeColor.Size.Code
                        End If
                    End If
                    If orl.SizeColor.Color.ID > 0 Then
                        l.SizeColor.Color = New Color
                        l.SizeColor.Color.Name = orl.SizeColor.Color.Name
                        If Not String.IsNullOrWhiteSpace(orl.SizeColor.Color.Code) Then
                            l.SizeColor.Color.Code = orl.SizeColor.Color.Code
                        End If
                    End If
                    If Not String.IsNullOrWhiteSpace(orl.SizeColor.EanNoString) Then
                        l.SizeColor.Gtin = orl.SizeColor.EanNoString
                    End If
                    If Not String.IsNullOrWhiteSpace(orl.SizeColor.SupplierArtNo) Then
                        l.SizeColor.SupplierArticleNo = orl.SizeColor.SupplierArtNo
                    End If
                End If

                ' Each of the three article group levels is included on its own terms, when its ID
                ' is above 0, with its number and name.
                If orl.Article.MainGroup.ID > 0 Then
                    l.Article.ArticleGroup1 = New Group
                    l.Article.ArticleGroup1.No = orl.Article.MainGroup.MainGroupNo
                    l.Article.ArticleGroup1.Name = orl.Article.MainGroup.Name
                End If
                If orl.Article.ArticleGroup2.ID > 0 Then
                    l.Article.ArticleGroup2 = New Group
                    l.Article.ArticleGroup2.No = orl.Article.ArticleGroup2.ArticleGroup2No
                    l.Article.ArticleGroup2.Name = orl.Article.ArticleGroup2.Name
                End If
                If orl.Article.ArticleGroup3.ID > 0 Then
                    l.Article.ArticleGroup3 = New Group
                    l.Article.ArticleGroup3.No = orl.Article.ArticleGroup3.ArticleGroup3No
                    l.Article.ArticleGroup3.Name = orl.Article.ArticleGroup3.Name
                End If
                l.Description = orl.Description
                l.Quantity = orl.Count
                l.NetPrice = orl.NetPrice
                l.GrossPrice = orl.Price
                l.Discount = orl.Discount
                l.NetAmount = orl.NetAmount
                l.GrossAmount = orl.Amount
                l.Cost = orl.Cost
                If Not String.IsNullOrWhiteSpace(orl.Info) Then
                    l.Info = orl.Info
                End If
                l.Employee.No = orl.Employee.ID
                l.Employee.Name = orl.Employee.Name
                If orl.Department.ID > 0 Then
                    l.Department = New Department
                    l.Department.No = orl.Department.DepartmentNo
                    l.Department.Name = orl.Department.Name
                End If
                If Not String.IsNullOrWhiteSpace(orl.ExternalRef) Then
                    l.ExternalRef = orl.ExternalRef
                End If
                no.OrderLines.Add(l)
            Next

            Return no
        End Function

    End Class

    ''' <summary>
    ''' One cash payment, copied from the order's list.
    ''' </summary>
    Public Class CashPayment

        Public Property Name As String
        Public Property Amount As Decimal
        Public Property Tip As Decimal

    End Class

    Public Class Employee

        Public Property No As Integer
        Public Property Name As String

    End Class

    ''' <summary>
    ''' Group, Group2 and Employee are null unless GetOrder sets them. The text fields are null when
    ''' their source value was blank.
    ''' </summary>
    Public Class Customer
        Public Property No As Integer
        Public Property Name As String
        Public Property Address As String
        Public Property Address2 As String
        Public Property Zip As String
        Public Property City As String
        Public Property Email As String
        Public Property Phone As String
        Public Property Phone2 As String
        Public Property CompanyNo As String
        Public Property Group As Group
        Public Property Group2 As Group
        Public Property Employee As Employee
    End Class

    Public Class DeliveryInfo

        Public Property Name As String
        Public Property Address As String
        Public Property Address2 As String
        Public Property Zip As String
        Public Property City As String
        Public Property Phone As String

    End Class

    ''' <summary>
    ''' Article and Employee are created with each line, so every line carries them. SizeColor and
    ''' Department are optional.
    ''' </summary>
    Public Class OrderLine
        Public Property Article As New Article
        Public Property SizeColor As SizeColor
        Public Property Description As String
        Public Property Quantity As Decimal
        Public Property NetPrice As Decimal
        Public Property GrossPrice As Decimal
        Public Property Discount As Decimal
        Public Property NetAmount As Decimal
        Public Property GrossAmount As Decimal
        Public Property Cost As Decimal
        Public Property Info As String
        Public Property Employee As New Employee
        Public Property Department As Department
        Public Property ExternalRef As String
        Public Property CreatedDate As DateTime
    End Class

    Public Class Article
        Public Property No As String
        Public Property Name As String
        Public Property ArticleGroup1 As Group
        Public Property ArticleGroup2 As Group
        Public Property ArticleGroup3 As Group
        Public Property Gtin As String
        Public Property ManufacturerArticleNo As String
        Public Property NobbNo As String
        Public Property SupplierArticleNo As String
        Public Property NoDiscount As Boolean
    End Class

    Public Class SizeColor
        Public Property Size As Size
        Public Property Color As Color
        Public Property Gtin As String
        Public Property SupplierArticleNo As String
    End Class

    Public Class Size
        Public Property Name As String
        Public Property Code As String
    End Class

    Public Class Color
        Public Property Name As String
        Public Property Code As String
    End Class

    ''' <summary>
    ''' Shared by customer and article groups. GetOrder fills No only for article groups.
    ''' </summary>
    Public Class Group
        Public Property No As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Filled with the department number and name, and only when the source department ID is above
    ''' 0.
    ''' </summary>
    Public Class Department
        Public Property No As Integer
        Public Property Name As String
    End Class

End Class
