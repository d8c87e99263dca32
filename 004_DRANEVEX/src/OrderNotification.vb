' Queues each saved order for every configured program whose filter accepts it, then delivers it
' as a JSON POST from one shared background worker. Activate loads the programs into a shared
' dictionary and hooks the order-saved event. The save handler writes queue rows through
' AddToQueue and wakes the worker through RunUpdater. The worker claims one pending row at a time
' under a row lock, builds the payload with Order.GetOrder, posts it, records the HTTP result on
' the row and prunes old sent rows. Server errors schedule a five-minute retry through a one-shot
' timer; queuing failures are emailed, and failed or cancelled emails are appended to a text file
' beside the executable.
Imports Newtonsoft.Json
Imports RestSharp
Imports RestSharp.Deserializers
Imports RestSharp.Serializers
Public Class OrderNotification
    ''' <summary>
    ''' One worker serves all programs. RunUpdater creates it on first use, and Deactivate keeps it,
    ''' so a later Activate reuses the same instance.
    ''' </summary>
    Private Shared mWorker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Active programs keyed by ID. The save handler reads them on the event's thread and the
    ''' worker reads them on its own thread, looking them up by the ProgramId on each queue row.
    ''' Deactivate clears the dictionary, and UploadOrder then treats rows for missing programs as
    ''' delivered.
    ''' </summary>
    Private Shared mPrograms As New Dictionary(Of Integer, OrderNotificationProgram)

    ''' <summary>
    ''' Deactivate runs first, so calling Activate again neither attaches the save handler twice nor
    ''' hits duplicate keys on Add. The handler is attached only when at least one program exists.
    ''' RunUpdater always runs, so rows already in the queue are processed.
    ''' </summary>
    Public Shared Sub Activate()
        Deactivate()
        For Each p In OrderNotificationProgram.GetList("")
            mPrograms.Add(p.ID, p)
        Next
        If mPrograms.Count > 0 Then
            AddHandler DRANEVEX.Order.SharedSaved, AddressOf SaveHandler
        End If
        RunUpdater()
    End Sub
    ''' <summary>
    ''' Only requests cancellation. The worker notices it at the top of its next loop pass, so an
    ''' upload in progress finishes first.
    ''' </summary>
    Public Shared Sub Deactivate()
        If mWorker IsNot Nothing Then
            mWorker.CancelAsync()
        End If
        mPrograms.Clear()
        RemoveHandler DRANEVEX.Order.SharedSaved, AddressOf SaveHandler
    End Sub


    ''' <summary>
    ''' For each program whose filter accepts the saved order, a queue row is added or reset. Each
    ''' program has its own Try, so an exception in one filter or insert is mailed to that program's
    ''' address and the remaining programs are still queued. The worker is started only when
    ''' something was queued.
    ''' </summary>
    Public Shared Sub SaveHandler(ByVal sender As Object, ByVal e As PELLANOR.SavedEventArgs)
        Dim order = TryCast(sender, DRANEVEX.Order)
        If order Is Nothing Then Return

        Dim queueChanged = False
        For Each p In mPrograms.Values
            Try
                If p.VerifyFilter(order) Then
                    AddToQueue(order.ID, p.ID)
                    queueChanged = True
                End If
            Catch ex As Exception
                SendEmailAsync(p.Email, $"Kunne ikke legge ordre {order.ID} i køen for program {p.Name} pga feilmelding: {ex.Message}")
            End Try
        Next
        If queueChanged Then
            RunUpdater()
        End If
    End Sub

    Private Shared Sub SendEmailAsync(emailAddress As String, message As String)

        ' vi må sende mailen asynkront fordi den ikke sender hvis den er aktivert fra en backgroundworker thread.
        ' det skyldes en bug i requestidentificasjon i webtjenesten
        Dim em = New PELLANOR.Email()
        ' The handler object carries the address and text, so the completion callback, which
        ' receives only event args, can write them to the log.
        Dim handler = New SendEmailAsyncResult With {.Email = emailAddress, .Message = message}
        AddHandler em.SendEmailAsyncResult, AddressOf handler.SendCompleted
        em.SendEmailAsync(False, Setup.SharedLicenceNo, emailAddress, "Galderel", emailAddress, $"Galderel ordrebeskjed feil for lisens {Setup.SharedLicenceNo} - {Setup.SharedName}", message, Nothing, Nothing)
    End Sub

    Private Class SendEmailAsyncResult
        Public Email As String
        Public Message As String
        ''' <summary>
        ''' A cancelled send is always logged. Otherwise only a non-blank EmailResult is logged,
        ''' together with the original address and message, to a file in the application startup
        ''' folder.
        ''' </summary>
        Public Sub SendCompleted(ByVal sender As Object, ByVal e As PELLANOR.Email.SendEmailAsyncResultEventArgs)
            If e.Cancelled Then
                IO.File.AppendAllText(IO.Path.Combine(Application.StartupPath, "OrderNorificationErrors.txt"), $"Ordernotification email to {Email} was cancelled: {Message}")
            Else
                If Not String.IsNullOrWhiteSpace(e.EmailResult) Then
                    IO.File.AppendAllText(IO.Path.Combine(Application.StartupPath, "OrderNorificationErrors.txt"), $"Ordernotification email to {Email} with message ""{Message}"" failed with error: {e.EmailResult}")
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Queues the same way as SaveHandler but without the per-program Try. An exception from a
    ''' filter or the database stops the loop and reaches whatever raised the event, and the
    ''' programs after it are not queued.
    ''' </summary>
    Public Shared Sub DeleteHandler(ByVal sender As Object, ByVal e As PELLANOR.DeletedEventArgs)
        Dim order = TryCast(sender, DRANEVEX.Order)
        If order Is Nothing Then Return

        Dim queueChanged = False
        For Each p In mPrograms.Values
            If p.VerifyFilter(order) Then
                AddToQueue(order.ID, p.ID)
                queueChanged = True
            End If
        Next
        If queueChanged Then
            RunUpdater()
        End If
    End Sub

    ''' <summary>
    ''' The update resets a row that is still unsent (OkTime null), and the worker's selection
    ''' accepts a null ReturnMessage, so the row is picked up at once. Example: after a 400 response
    ''' a row has ReturnMessage set and RetryTime null, so it is never selected; saving the order
    ''' again clears both fields and the order is sent on the next pass.
    ''' </summary>
    Private Shared Sub AddToQueue(ByVal orderId As Integer, ByVal programId As Integer)
        Using cn As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim cmd = cn.CreateCommand()
            ' readpast skips a row the worker holds locked during its upload. Saving at that
            ' moment updates nothing, so a second pending row is inserted and the order is sent
            ' once more.
            cmd.CommandText = "update OrderNotificationQueue set returnmessage=null, retrytime=null from OrderNotificationQueue with (updlock, readpast) where OrderId=@OrderId and ProgramId=@ProgramId and OkTime is null"
            cmd.Parameters.Add("OrderId", System.Data.SqlDbType.Int).Value = orderId
            cmd.Parameters.Add("ProgramId", System.Data.SqlDbType.Int).Value = programId
            cn.Open()
            If cmd.ExecuteNonQuery = 0 Then
                ' ingen rader ble endret. Dette vil være standardtilfellet
                cmd.CommandText = "Insert into OrderNotificationQueue (OrderId,ProgramId) values (@OrderId, @ProgramId)"
                cmd.ExecuteNonQuery()
            End If
            cn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' If a run is already going, nothing new is started. That run keeps selecting rows until none
    ''' are eligible, so rows queued before its final empty selection are still handled.
    ''' </summary>
    Public Shared Sub RunUpdater()
        If mWorker Is Nothing Then
            mWorker = New System.ComponentModel.BackgroundWorker
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf ProcessQueue
            AddHandler mWorker.RunWorkerCompleted, AddressOf ProcessQueueComplete
        End If
        If Not mWorker.IsBusy Then
            mWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' The branches are tested in this order because reading e.Result throws when the run was
    ''' cancelled or ended with an exception.
    ''' </summary>
    Private Shared Sub ProcessQueueComplete(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            ' Kjøringen ble avbrutt. Dette skjer når programmet er avsluttet, og da blir denne hendelsen ikke kjørt. 
            ' Uansett bør vi ikke gjøre noe her.

        ElseIf e.Error IsNot Nothing Then
            ' kjøringen feilet. Ingen feilmeldinger kastes ut, så dette skal i utgangspunktet ikke skje. 
            ' Men, hvis rutinen mekanisk har feilet (f.eks. en annen tabell for køen), må vi ha karantene før den prøver igjen.
            ' Vent 5 minutt og prøv igjen
            Dim t As New Timers.Timer(300000)
            ' Timers.Timer raises Elapsed on a thread-pool thread. The first handler restarts the
            ' worker, the second closes the timer, and AutoReset False makes the timer fire only
            ' once.
            AddHandler t.Elapsed, Sub() RunUpdater()
            AddHandler t.Elapsed, Sub(timer, args) timer?.Close()
            t.AutoReset = False
            t.Start()

        ElseIf e.Result IsNot Nothing Then
            ' ProcessQueue sets Result to 5 after any server error, so the wait is 5 × 60000 =
            ' 300000 ms, matching the five-minute RetryTime written to the row. With no server
            ' error, Result is Nothing and no further run is scheduled.
            If TypeOf e.Result Is Integer Then
                Dim t As New Timers.Timer(DirectCast(e.Result, Integer) * 60000)
                AddHandler t.Elapsed, Sub() RunUpdater()
                AddHandler t.Elapsed, Sub(timer, args) timer?.Close()
                t.AutoReset = False
                t.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, with one connection for the whole run and one transaction per
    ''' row. Each pass claims the first eligible row, uploads it, records the outcome, commits and
    ''' then prunes. The loop ends when the select finds nothing or when cancellation is requested
    ''' between rows. If building the payload throws, the run ends, the uncommitted transaction goes
    ''' away with the connection and the row stays eligible; the completion handler then retries
    ''' after five minutes.
    ''' </summary>
    Private Shared Sub ProcessQueue(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim worker = DirectCast(sender, System.ComponentModel.BackgroundWorker)
        Using cn As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            cn.Open()
            Dim cont = True
            Do While cont
                ' Checked before any transaction is opened, so leaving here holds no row lock, and
                ' Using closes the connection.
                If worker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
                Dim t As System.Data.SqlClient.SqlTransaction = cn.BeginTransaction()

                Dim cmd = cn.CreateCommand
                cmd.Transaction = t
                ' updlock holds the chosen row until commit, across the HTTP call, and readpast
                ' makes other readers skip it instead of waiting. A row is eligible when it is
                ' unsent and either has never been tried or was reset by AddToQueue (ReturnMessage
                ' null), or its RetryTime from a server error has passed.
                cmd.CommandText = "Select top 1 OrderNotificationQueueId, OrderId, ProgramId from OrderNotificationQueue with (updlock, readpast) where OkTime is null and (ReturnMessage is null or RetryTime<getdate())"
                Dim rdr = cmd.ExecuteReader
                cont = rdr.Read()
                If cont Then
                    Dim queueId = rdr.GetInt32(0)
                    Dim orderId = rdr.GetInt32(1)
                    Dim programId = rdr.GetInt32(2)
                    rdr.Close()
                    Dim uploadMessage = UploadOrder(orderId, programId)
                    ' Stored as code and text, e.g. a 404 with body "Not found" becomes "404 Not
                    ' found".
                    cmd.Parameters.AddWithValue("message", uploadMessage.Key & " " & uploadMessage.Value)
                    ' A 2xx code marks the row sent. A code of 500 or above schedules a retry five
                    ' minutes ahead by the server clock and tells the completion handler to wake
                    ' up then.
                    If uploadMessage.Key >= 200 AndAlso uploadMessage.Key <= 299 Then
                        cmd.CommandText = "update OrderNotificationQueue set returnmessage=@message, OkTime=getdate() where OrderNotificationQueueId=" & queueId
                    ElseIf uploadMessage.Key >= 500 Then
                        cmd.CommandText = "update OrderNotificationQueue set returnmessage=@message, retrytime=dateadd(minute, 5, getdate()) where OrderNotificationQueueId=" & queueId
                        e.Result = 5
                    Else
                        ' Any other code, including 4xx and the -1 returned for a caught
                        ' exception, is recorded with RetryTime null. The row stays unsent but is
                        ' not selected again until AddToQueue resets it.
                        cmd.CommandText = "update OrderNotificationQueue set returnmessage=@message, retrytime=null where OrderNotificationQueueId=" & queueId
                    End If
                    cmd.ExecuteNonQuery()
                    t.Commit()
                    ' Runs after each processed row on its own connection, outside the
                    ' transaction.
                    CleanQueue(programId)

                Else
                    ' No eligible row, so cont is False and the loop ends; the open transaction is
                    ' never committed and goes away with the connection.
                    rdr.Close()
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Deletes sent rows older than the retention of the program just processed. The delete has no
    ''' ProgramId filter, so that retention applies to the sent rows of every program. When the
    ''' program is no longer loaded, the LogRetentionDays of a newly constructed program is used.
    ''' Example: LogRetentionDays 30 removes rows whose OkTime is more than 30 days old.
    ''' </summary>
    Private Shared Sub CleanQueue(programId As Integer)
        Dim program As OrderNotificationProgram
        If Not mPrograms.TryGetValue(programId, program) Then
            program = New OrderNotificationProgram
        End If
        Using cn As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New System.Data.SqlClient.SqlCommand("Delete from OrderNotificationQueue where OkTime<@BeforeDate", cn)
                ' The cutoff uses this machine's clock, while OkTime was written with the database
                ' server's getdate().
                cmd.Parameters.Add("BeforeDate", System.Data.SqlDbType.DateTime).Value = Now.AddDays(-program.LogRetentionDays)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns 200 when the program is no longer loaded or the order's ID comes back as 0, so such
    ''' rows are marked sent and never retried. Otherwise it builds the payload and posts it to the
    ''' program's URL with the program's encoded headers.
    ''' </summary>
    Private Shared Function UploadOrder(orderId As Integer, programId As Integer) As KeyValuePair(Of Integer, String)
        Dim prog As OrderNotificationProgram
        If Not mPrograms.TryGetValue(programId, prog) Then
            Return New KeyValuePair(Of Integer, String)(200, "Programmet var slettet")
        End If

        Dim order As New DRANEVEX.Order(orderId)
        If order.ID = 0 Then
            Return New KeyValuePair(Of Integer, String)(200, "Fant ikke ordren")
        End If
        Dim noti = OrderNotification.Order.GetOrder(order)
        Return UploadOrder(noti, prog.Url, prog.Headers)
    End Function

    ''' <summary>
    ''' Set as the request's JSON serializer, so Json.NET writes the body and omits null properties;
    ''' GetOrder relies on this by leaving absent values as Nothing. Deserialize does not use these
    ''' settings, and the remaining properties only satisfy the RestSharp interfaces.
    ''' </summary>
    Private Class NewtonsoftJsonDeserializer
        Implements IDeserializer, ISerializer

        Private JsonSerializerSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }

        Public Function Deserialize(Of T)(response As IRestResponse) As T Implements IDeserializer.Deserialize

            Return JsonConvert.DeserializeObject(Of T)(response.Content)
        End Function

        Public Function Serialize(obj As Object) As String Implements ISerializer.Serialize

            Return JsonConvert.SerializeObject(obj, JsonSerializerSettings)
        End Function

        Public Property RootElement As String Implements IDeserializer.RootElement, ISerializer.RootElement

        Public Property [Namespace] As String Implements IDeserializer.Namespace, ISerializer.Namespace

        Public Property DateFormat As String Implements IDeserializer.DateFormat, ISerializer.DateFormat

        Public Property ContentType As String = "application/json" Implements ISerializer.ContentType

    End Class
    ''' <summary>
    ''' Returns the HTTP status with the response body, or with the transport error message when
    ''' RestSharp reports an ErrorException. Any exception thrown here, such as from an invalid URL
    ''' or malformed Base64, becomes code -1, which ProcessQueue stores without retry.
    ''' </summary>
    Private Shared Function UploadOrder(order As OrderNotification.Order, url As String, base64EncodedHeaders As String) As KeyValuePair(Of Integer, String)
        Dim restClient As RestSharp.IRestClient
        Dim response As RestSharp.IRestResponse
        Dim request As RestSharp.IRestRequest

        Try
            restClient = New RestClient(url)

            ' Every request carries two default headers: the licence number and the value returned
            ' by CryptoTools.GetHash.
            restClient.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
            restClient.AddDefaultHeader("x-altalio-hash", MobilePayment.CryptoTools.GetHash)

            request = New RestRequest(RestSharp.Method.POST)
            request.JsonSerializer = New NewtonsoftJsonDeserializer
            If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
                ' Extra headers are Base64 of UTF-8 text, one header per line with CRLF or LF
                ' endings. Each line is split at its first space, and trailing colons are trimmed
                ' from the name. Example: "X-Api-Key: abc 123" gives name "X-Api-Key" and value
                ' "abc 123", while "X-Flag:" gives "X-Flag" with an empty value.
                For Each hdr In System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split({vbCrLf, vbLf}, StringSplitOptions.None)
                    Dim nameValue = hdr.Split(New Char() {" "c}, 2)
                    If nameValue.Length > 1 Then
                        request.AddHeader(nameValue(0).TrimEnd(":"c), nameValue(1))
                    Else
                        request.AddHeader(nameValue(0).TrimEnd(":"c), String.Empty)
                    End If
                Next
            End If
            request.AddJsonBody(order)
            response = restClient.Execute(request)
            If response.ErrorException Is Nothing Then
                Return New KeyValuePair(Of Integer, String)(response.StatusCode, response.Content)
            Else
                Return New KeyValuePair(Of Integer, String)(response.StatusCode, response.ErrorMessage)
            End If
        Catch ex As Exception
            Return New KeyValuePair(Of Integer, String)(-1, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' JSON payload for one order. Customer, Employee and OrderLines start out instantiated, so
    ''' they are sent. The other reference and nullable members stay Nothing, and are left out of
    ''' the JSON, unless GetOrder finds data for them.
    ''' </summary>
    Public Class Order
        Public Property OrderId As Integer
        Public Property Customer As New OrderNotification.Customer
        Public Property Employee As New OrderNotification.Employee
        Public Property Department As OrderNotification.Department
        Public Property OrderDate As DateTime
        Public Property DeliveryDate As Date?
        Public Property InvoiceDate As Date?
        Public Property InvoiceNo As Integer?
        Public Property KidCode As String
        Public Property Info As String
        Public Property Reference As String
        Public Property YourRef As String
        Public Property DeliveryInfo As OrderNotification.DeliveryInfo
        Public Property OrderLines As New List(Of OrderNotification.OrderLine)
        Public Property NetInvoiceFee As Decimal?
        Public Property GrossInvoiceFee As Decimal?
        Public Property ExternalRef As String
        Public Property ExternalLoyalty As String
        Public Property PosRegisterId As String
        Public Property EftposText As String
        Public Property CashPayments As List(Of CashPayment)
        Public Property OrderType As OrderType
        Public Property OrderTemplate As OrderTemplate

        ''' <summary>
        ''' Maps the business order to the payload. Strings are copied only when not blank, and
        ''' sub-objects such as groups, department and template only when their ID is above 0, so
        ''' missing data is omitted rather than sent as empty values.
        ''' </summary>
        Public Shared Function GetOrder(order As DRANEVEX.Order) As Order
            Dim noti As New OrderNotification.Order
            noti.OrderId = order.ID
            noti.Customer.No = order.Customer.CustomerNo
            noti.Customer.Name = order.Customer.Name
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingAddress) Then noti.Customer.Address = order.Customer.MailingAddress
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingAddress2) Then noti.Customer.Address2 = order.Customer.MailingAddress2
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingZip) Then noti.Customer.Zip = order.Customer.MailingZip
            If Not String.IsNullOrWhiteSpace(order.Customer.MailingCity) Then noti.Customer.City = order.Customer.MailingCity
            If Not String.IsNullOrWhiteSpace(order.Customer.Email) Then noti.Customer.Email = order.Customer.Email
            ' The payload's Phone comes from Telephone, and Phone2 comes from Phone.
            If Not String.IsNullOrWhiteSpace(order.Customer.Telephone) Then noti.Customer.Phone = order.Customer.Telephone
            If Not String.IsNullOrWhiteSpace(order.Customer.Phone) Then noti.Customer.Phone2 = order.Customer.Phone
            If Not String.IsNullOrWhiteSpace(order.Customer.CompanyNo) Then noti.Customer.CompanyNo = order.Customer.CompanyNo
            If order.Customer.CustomerGroup.ID > 0 Then
                noti.Customer.Group = New Group()
                noti.Customer.Group.Name = order.Customer.CustomerGroup.Name
            End If
            If order.Customer.CustomerGroup2.ID > 0 Then
                noti.Customer.Group2 = New Group()
                noti.Customer.Group2.Name = order.Customer.CustomerGroup2.Name
            End If
            If order.Customer.Employee.ID > 0 Then
                noti.Customer.Employee = New Employee()
                noti.Customer.Employee.No = order.Customer.Employee.ID
                noti.Customer.Employee.Name = order.Customer.Employee.Name
            End If

            noti.Employee.No = order.Employee.ID
            noti.Employee.Name = order.Employee.Name
            noti.OrderDate = order.OrderDate
            noti.DeliveryDate = order.DeliveryDate
            noti.InvoiceDate = order.InvoiceDate
            ' An invoice number of 0 or less counts as none and is left out.
            If order.InvoiceNo > 0 Then noti.InvoiceNo = order.InvoiceNo
            If Not String.IsNullOrWhiteSpace(order.KidCode) Then noti.KidCode = order.KidCode
            If Not String.IsNullOrWhiteSpace(order.Info) Then noti.Info = order.Info
            If Not String.IsNullOrWhiteSpace(order.Reference) Then noti.Reference = order.Reference
            If Not String.IsNullOrWhiteSpace(order.YourRef) Then noti.YourRef = order.YourRef

            ' deliveryinfo
            If Not String.IsNullOrWhiteSpace(order.DeliveryName) Then
                ' DeliveryInfo is created on the first non-blank delivery field, so it is omitted
                ' when all six fields are blank.
                If noti.DeliveryInfo Is Nothing Then
                    noti.DeliveryInfo = New DeliveryInfo()
                End If
                noti.DeliveryInfo.Name = order.DeliveryName
            End If
            If Not String.IsNullOrWhiteSpace(order.DeliveryAddress1) Then
                If noti.DeliveryInfo Is Nothing Then
                    noti.DeliveryInfo = New DeliveryInfo()
                End If
                noti.DeliveryInfo.Address = order.DeliveryAddress1
            End If
            If Not String.IsNullOrWhiteSpace(order.DeliveryAddress2) Then
                If noti.DeliveryInfo Is Nothing Then
                    noti.DeliveryInfo = New DeliveryInfo()
                End If
                noti.DeliveryInfo.Address2 = order.DeliveryAddress2
            End If
            If Not String.IsNullOrWhiteSpace(order.DeliveryZip) Then
                If noti.DeliveryInfo Is Nothing Then
                    noti.DeliveryInfo = New DeliveryInfo()
                End If
                noti.DeliveryInfo.Zip = order.DeliveryZip
            End If
            If Not String.IsNullOrWhiteSpace(order.DeliveryCity) Then
                If noti.DeliveryInfo Is Nothing Then
                    noti.DeliveryInfo = New DeliveryInfo()
                End If
                noti.DeliveryInfo.City = order.DeliveryCity
            End If
            If Not String.IsNullOrWhiteSpace(order.DeliveryPhone) Then
                If noti.DeliveryInfo Is Nothing Then
                    noti.DeliveryInfo = New DeliveryInfo()
                End If
                noti.DeliveryInfo.Phone = order.DeliveryPhone
            End If

            If order.InvoiceFeeAmount <> 0 Then
                noti.NetInvoiceFee = order.InvoiceFeeAmount
                ' The gross fee adds VAT given as a percentage: net 50 with InvoiceFeeVat 25 gives
                ' 50 × 1.25 = 62.5. A zero fee leaves both fields out.
                noti.GrossInvoiceFee = order.InvoiceFeeAmount * (1 + (order.InvoiceFeeVat / 100))
            End If

            If order.Department.ID > 0 Then
                noti.Department = New Department()
                noti.Department.No = order.Department.DepartmentNo
                noti.Department.Name = order.Department.Name
            End If
            If Not String.IsNullOrWhiteSpace(order.ExternalRef) Then
                noti.ExternalRef = order.ExternalRef
            End If

            If Not String.IsNullOrWhiteSpace(order.ExternalLoyalty) Then
                noti.ExternalLoyalty = order.ExternalLoyalty
            End If

            ' Always set to the licence number and the SelviFenGroup ID joined by a hyphen, e.g.
            ' licence 1234 and group 7 give "1234-7", even when the group ID is 0.
            noti.PosRegisterId = String.Format("{0}-{1}", Setup.SharedLicenceNo, order.SelviFenGroup.ID)

            If Not String.IsNullOrWhiteSpace(order.RecieptText) Then
                noti.EftposText = order.RecieptText
            End If

            ' Missing or empty payments leave CashPayments as Nothing, so it is omitted.
            If order.CashPayments IsNot Nothing AndAlso order.CashPayments.Count > 0 Then
                noti.CashPayments = New List(Of CashPayment)
                For Each cp In order.CashPayments
                    noti.CashPayments.Add(New CashPayment With {
                                          .Name = cp.Name,
                                          .Amount = cp.Amount,
                                          .Tip = cp.Tip,
                                          .Surcharge = cp.Surcharge
                                      })
                Next
            End If
            noti.OrderType = order.OrderType
            If order.OrderTemplate.ID > 0 Then
                noti.OrderTemplate = New OrderTemplate()
                noti.OrderTemplate.Id = order.OrderTemplate.ID
                noti.OrderTemplate.Name = order.OrderTemplate.Name
                noti.OrderTemplate.AffectsAvailability = order.OrderTemplate.AffectsAvailability
                noti.OrderTemplate.CanBeInvoiced = order.OrderTemplate.CanBeInvoiced
                noti.OrderTemplate.ExcludeTurnover = order.OrderTemplate.ExcludeTurnover
                noti.OrderTemplate.AffectsCreditLimit = order.OrderTemplate.AffectsCreditLimit
            End If
            ' Each line gets a fresh Article and Employee from OrderLine's initializers; only the
            ' parts below that are guarded by conditions are optional.
            For Each ol In order.OrderLines
                Dim line As New OrderNotification.OrderLine
                line.CreatedDate = ol.OrderLineDate
                line.Article.No = ol.Article.ArticleNo
                line.Article.Name = ol.Article.Name

                If Not String.IsNullOrWhiteSpace(ol.Article.FirstEanNo) Then
                    line.Article.Gtin = ol.Article.FirstEanNo
                End If
                If Not String.IsNullOrWhiteSpace(ol.Article.ProducerArticleNo) Then
                    line.Article.ManufacturerArticleNo = ol.Article.ProducerArticleNo
                End If
                If Not String.IsNullOrWhiteSpace(ol.Article.NobbNo) Then
                    line.Article.NobbNo = ol.Article.NobbNo
                End If
                If Not String.IsNullOrWhiteSpace(ol.Article.SupplierArticleNo) Then
                    line.Article.SupplierArticleNo = ol.Article.SupplierArticleNo
                End If
                line.Article.NoDiscount = ol.Article.NoDiscount

                ' Size og Color hvis tilgjengelig
                If ol.SizeColor.ID > 0 Then
                    ' SizeColor is created when the variant ID is above 0, but Size and Color
                    ' inside it only when their own IDs are above 0 too, so a variant may carry
                    ' only a GTIN or a supplier number.
                    line.SizeColor = New OrderNotification.SizeColor
                    If ol.SizeColor.Size.ID > 0 Then
                        line.SizeColor.Size = New Size
                        line.SizeColor.Size.Name = ol.SizeColor.Size.Name
                        If Not String.IsNullOrWhiteSpace(ol.SizeColor.Size.Code) Then
                            line.SizeColor.Size.Code = ol.SizeColor.Size.Code
                        End If
                    End If
                    If ol.SizeColor.Color.ID > 0 Then
                        line.SizeColor.Color = New Color
                        line.SizeColor.Color.Name = ol.SizeColor.Color.Name
                        If Not String.IsNullOrWhiteSpace(ol.SizeColor.Color.Code) Then
                            line.SizeColor.Color.Code = ol.SizeColor.Color.Code
                        End If
                    End If
                    If Not String.IsNullOrWhiteSpace(ol.SizeColor.EanNoString) Then
                        line.SizeColor.Gtin = ol.SizeColor.EanNoString
                    End If
                    If Not String.IsNullOrWhiteSpace(ol.SizeColor.SupplierArtNo) Then
                        line.SizeColor.SupplierArticleNo = ol.SizeColor.SupplierArtNo
                    End If
                End If
                ' Produktgruppe 1-3 hvis tilgjengelig
                If ol.Article.MainGroup.ID > 0 Then
                    line.Article.ArticleGroup1 = New Group
                    line.Article.ArticleGroup1.No = ol.Article.MainGroup.MainGroupNo
                    line.Article.ArticleGroup1.Name = ol.Article.MainGroup.Name
                End If
                If ol.Article.ArticleGroup2.ID > 0 Then
                    line.Article.ArticleGroup2 = New Group
                    line.Article.ArticleGroup2.No = ol.Article.ArticleGroup2.ArticleGroup2No
                    line.Article.ArticleGroup2.Name = ol.Article.ArticleGroup2.Name
                End If
                If ol.Article.ArticleGroup3.ID > 0 Then
                    line.Article.ArticleGroup3 = New Group
                    line.Article.ArticleGroup3.No = ol.Article.ArticleGroup3.ArticleGroup3No
                    line.Article.ArticleGroup3.Name = ol.Article.ArticleGroup3.Name
                End If
                line.Description = ol.Description
                ' Quantity comes from Count, GrossPrice from Price and GrossAmount from Amount;
                ' the net figures and Cost are copied under the same names.
                line.Quantity = ol.Count
                line.NetPrice = ol.NetPrice
                line.GrossPrice = ol.Price
                line.Discount = ol.Discount
                line.NetAmount = ol.NetAmount
                line.GrossAmount = ol.Amount
                line.Cost = ol.Cost
                If Not String.IsNullOrWhiteSpace(ol.Info) Then line.Info = ol.Info
                ' The line employee is always sent, with the ID copied as No even when it is 0.
                line.Employee.No = ol.Employee.ID
                line.Employee.Name = ol.Employee.Name
                If ol.Department.ID > 0 Then
                    line.Department = New Department()
                    line.Department.No = ol.Department.DepartmentNo
                    line.Department.Name = ol.Department.Name
                End If
                If Not String.IsNullOrWhiteSpace(ol.ExternalRef) Then
                    line.ExternalRef = ol.ExternalRef
                End If
                noti.OrderLines.Add(line)
            Next

            Return noti
        End Function

    End Class
    Public Class CashPayment
        Public Property Name As String
        Public Property Amount As Decimal
        Public Property Tip As Decimal
        Public Property Surcharge As Decimal
    End Class
    Public Class Employee
        Public Property No As Integer
        Public Property Name As String
    End Class
    ''' <summary>
    ''' GetOrder sets each customer string only when it is non-blank, and sets Group, Group2 and
    ''' Employee only when their IDs are above 0.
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
    ''' One payload line. Article and Employee start out instantiated, while SizeColor and
    ''' Department are set only when GetOrder finds them.
    ''' </summary>
    Public Class OrderLine
        Public Property Article As New OrderNotification.Article
        Public Property SizeColor As OrderNotification.SizeColor
        Public Property Description As String
        Public Property Quantity As Decimal
        Public Property NetPrice As Decimal
        Public Property GrossPrice As Decimal
        Public Property Discount As Decimal
        Public Property NetAmount As Decimal
        Public Property GrossAmount As Decimal
        Public Property Cost As Decimal
        Public Property Info As String
        Public Property Employee As New OrderNotification.Employee
        Public Property Department As OrderNotification.Department
        Public Property ExternalRef As String
        Public Property CreatedDate As Date
    End Class
    Public Class Article
        Public Property No As String 'Artikkelnummer
        Public Property Name As String 'Navn
        Public Property ArticleGroup1 As OrderNotification.Group 'Navn og nummer
        Public Property ArticleGroup2 As OrderNotification.Group ' Navn og nummer hvis tilgjengelig
        Public Property ArticleGroup3 As OrderNotification.Group ' Navn og nummer hvis tilgjengelig
        Public Property Gtin As String ' Main EAN. kan være tom
        Public Property ManufacturerArticleNo As String ' produsent art. nr
        Public Property NobbNo As String
        Public Property SupplierArticleNo As String
        Public Property NoDiscount As Boolean ' Hvorvidt varen ikke kan kjøpes med rabatt
    End Class
    Public Class SizeColor
        Public Property Size As OrderNotification.Size ' navn og hvis tilgjengelig Code
        Public Property Color As OrderNotification.Color ' navn og hvis tilgjengelig Code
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
    ''' Shared by customer groups and article groups 1 to 3. For customer groups only Name is set,
    ''' so No stays 0 and is still written, since only nulls are omitted.
    ''' </summary>
    Public Class Group
        Public Property No As Integer
        Public Property Name As String
    End Class
    Public Class Department
        Public Property No As Integer
        Public Property Name As String
    End Class
    ''' <summary>
    ''' Sent only when the order's template ID is above 0, with the Id and the four flags copied
    ''' directly.
    ''' </summary>
    Public Class OrderTemplate
        Public Property Id As Integer
        Public Property Name As String
        Public Property AffectsAvailability As Boolean
        Public Property CanBeInvoiced As Boolean
        Public Property ExcludeTurnover As Boolean
        Public Property AffectsCreditLimit As Boolean
    End Class

End Class
