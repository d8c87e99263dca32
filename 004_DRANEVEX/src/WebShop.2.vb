' Registers the shop with the web service and keeps a database queue of pending changes, which a
' single shared background worker drains one row at a time. Callers add rows in bulk by inserting
' into webshopqueue, or one object at a time through the UpdateWebShop overloads; these map a
' saved or deleted business object to an object type and id, then call RunUpdater. The worker
' takes the next due row under an update lock and dispatches it by object type to a send method.
' It deletes the row on success, or records the message and a retry time on failure. When the
' worker finishes, QueueWorkerComplete schedules a timed restart after errors, and restarts at
' once if QueueShouldRun was set while it ran.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net
Imports System.Web.Services.Protocols
Imports PELLANOR
Imports DRANEVEX.no.obsatia.webshop

Partial Public Class WebShop
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Sends the company data from Setup plus Email to the web service. Returns True with a user
    ''' text in Message on success, or False with the failure reason in Message. On a new
    ''' registration, shown by a non-empty adminUserName, it stores the returned id and encrypted
    ''' password, empties the queue and requeues every visible article with its image, plus a
    ''' SendImage item.
    ''' </summary>
    Public Shared Function CreateWebShop(Email As String, ByRef Message As String, WsUrl As String) As Boolean
        Dim s As New Setup

        Dim ws As New WebshopWSService
        ' An empty WsUrl keeps the proxy's default endpoint, and the same empty value is later
        ' stored as NULL.
        If WsUrl <> String.Empty Then ws.Url = WsUrl

        Dim c As New webCompany
        c.password = mPassword
        ' All three delivery fields switch together on the visiting address line, so street, zip
        ' and city always come from one address; e.g. a blank visiting line gives the mailing
        ' street, zip and city, even if a visiting zip is filled in.
        c.deliveryAddressLine1 = If(s.VisitingAddress.Trim = String.Empty, s.MailingAddress.Trim, s.VisitingAddress.Trim)
        c.deliveryZipCode = If(s.VisitingAddress.Trim = String.Empty, s.MailingZip.Trim, s.VisitingZip.Trim)
        c.deliveryCity = If(s.VisitingAddress.Trim = String.Empty, s.MailingCity.Trim, s.VisitingCity.Trim)
        c.email = s.CompanyEmail.Trim
        c.fax = s.Telefax.Trim
        c.invoiceAddressLine1 = s.MailingAddress.Trim
        c.invoiceZipCode = s.MailingZip.Trim
        c.invoiceCity = s.MailingCity.Trim
        c.legalName = s.Name.Trim
        c.licenseNo = s.LicenceNo.Trim
        ' The display name prefers Name2, while legalName always keeps Name.
        If s.Name2.Trim = String.Empty Then
            c.name = s.Name.Trim
        Else
            c.name = s.Name2.Trim
        End If
        c.orgNo = s.CompanyNo.Trim
        c.phone = s.Telephone.Trim
        c.postAddressLine1 = s.MailingAddress.Trim
        c.postZipCode = s.MailingZip.Trim
        c.postCity = s.MailingCity.Trim
        c.emailWebshopInfo = Email.Trim

        Dim Res As createDeltasWebshopResponse
        Try
            ' Any exception from the call, including network and SOAP faults, becomes a False
            ' return with the exception text appended.
            Res = ws.createWebshop(c)
        Catch ex As Exception
            Message = "Feilmelding ved oppretting av webshop." & vbNewLine & ex.Message
            Return False
        End Try

        ' A missing response or a missing insertUpdate block counts as failure.
        If Res Is Nothing OrElse Res.insertUpdate Is Nothing Then
            Message = "Feilmelding ved oppretting av webshop." & vbNewLine & "Returen fra webshop var blank"
            Return False
        ElseIf Res.insertUpdate.operationResult <> OperationResult.OK Then
            ' Picks the most specific message available: the human-readable one first, then the
            ' technical one, then a generic text. In VB a Nothing string compares equal to
            ' String.Empty, so a null message is skipped like an empty one.
            If Res.insertUpdate.humanErrorMessage <> String.Empty Then
                Message = Res.insertUpdate.humanErrorMessage
            ElseIf Res.insertUpdate.errorMessage <> String.Empty Then
                Message = Res.insertUpdate.errorMessage
            Else
                Message = "Feilet av ukjent årsak"
            End If
            Return False
        ElseIf Res.adminUserName Is Nothing Then 'Tom adminusername betyr at det bare var oppdatering av info pga 2. parameter er true, false ville inneholdt adminusername
            Message = "Login og passord var korrekt. Dine lisensopplysninger er nå oppdatert på webben."
            Return True
        Else
            ' The credential and queue rewrite below runs between Deactivate and Activate, and the
            ' first new queue item is added only after Activate.
            Deactivate()
            Using Connection As New SqlConnection(Database.CurrentDatabase)
                Dim c1 As SqlCommand = Connection.CreateCommand
                c1.Parameters.AddWithValue("ObsatiaId", Res.obsatiaId)
                ' The password from the response is stored encrypted with Encrypting.Encrypt
                ' rather than as plain text.
                c1.Parameters.AddWithValue("Password", Encrypting.Encrypt(Res.password, "ENCRYPTION_KEY"))
                c1.Parameters.AddWithValue("WsUrl", If(WsUrl = String.Empty, DBNull.Value, WsUrl))
                ' The update has no WHERE clause, so it changes every row of webshop. A new row is
                ' inserted only when no row existed.
                c1.CommandText = "update webshop set WsUrl=@WsUrl, ObsatiaId=@ObsatiaId, Password=@Password"
                Connection.Open()
                If c1.ExecuteNonQuery = 0 Then
                    c1.CommandText = "insert into webshop (ObsatiaId, Password, WsUrl) values (@ObsatiaId, @Password, @WsUrl)"
                    c1.ExecuteNonQuery()
                End If
                Connection.Close()
            End Using

            Using Connection As New SqlConnection(Database.CurrentDatabase)
                Dim c1 As SqlCommand = Connection.CreateCommand
                ' Deletes all queue rows not currently locked by another session; readpast skips
                ' rows the worker holds, so an item being processed survives this wipe.
                c1.CommandText = "delete WebshopQueue from WebshopQueue with (index(IDX_WebshopQueue_Sort), updlock, readpast)"
                Connection.Open()
                c1.ExecuteNonQuery()
                ' Requeues every article visible on the web as ArticleWithImage, so the newly
                ' registered shop receives full article data.
                c1.CommandText = "Insert into webshopqueue (ot,oid) select @ArticleWithImage, articleid from articles where visibleonweb=1"
                c1.Parameters.AddWithValue("ArticleWithImage", WebShop.ObjectType.ArticleWithImage)
                c1.ExecuteNonQuery()
                Connection.Close()
            End Using
            Activate()
            ' Adds a SendImage item with id 0 and starts the worker.
            UpdateWebShop(WebShop.ObjectType.SendImage, 0)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Queues a stock update for every visible article and starts the worker. These rows skip the
    ''' duplicate check in AddToWebShopQueue, so an article already queued gets a second row.
    ''' </summary>
    Public Shared Sub UpdateStockOnAllArticles()
        Using Connection As New SqlConnection(CurrentDatabase)
            Dim c As SqlCommand = Connection.CreateCommand
            Connection.Open()
            c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articleid from articles where visibleonweb=1"
            c.Parameters.AddWithValue("Ot", WebShop.ObjectType.ArticleStockCount)
            c.ExecuteNonQuery()
            Connection.Close()
        End Using
        RunUpdater()
    End Sub

    ''' <summary>
    ''' Queues all three group levels as Group1, Group2 and Group3, taken from the web group tables
    ''' or the regular group tables depending on mUseWebArticleGroups.
    ''' </summary>
    Public Shared Sub UpdateAllGroups()
        Using Connection As New SqlConnection(CurrentDatabase)
            Dim c As SqlCommand = Connection.CreateCommand
            Connection.Open()
            If mUseWebArticleGroups Then
                c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, webarticlegroup1id from webarticlegroup1s"
                c.Parameters.AddWithValue("Ot", WebShop.ObjectType.Group1)
                c.ExecuteNonQuery()
                c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, webarticlegroup2id from webarticlegroup2s"
                ' The one parameter is reused and only its value changes between the three
                ' inserts, so Parameters(0) must stay the Ot parameter.
                c.Parameters(0).Value = WebShop.ObjectType.Group2
                c.ExecuteNonQuery()
                c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, webarticlegroup3id from webarticlegroup3s"
                c.Parameters(0).Value = WebShop.ObjectType.Group3
                c.ExecuteNonQuery()
            Else
                c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, maingroupid from maingroups"
                c.Parameters.AddWithValue("Ot", WebShop.ObjectType.Group1)
                c.ExecuteNonQuery()
                c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articlegroup2id from articlegroup2s"
                c.Parameters(0).Value = WebShop.ObjectType.Group2
                c.ExecuteNonQuery()
                c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articlegroup3id from articlegroup3s"
                c.Parameters(0).Value = WebShop.ObjectType.Group3
                c.ExecuteNonQuery()
            End If
            Connection.Close()
        End Using
        RunUpdater()
    End Sub

    ''' <summary>
    ''' SendImages chooses ArticleWithImage instead of Article for every visible article.
    ''' </summary>
    Public Shared Sub UpdateAllArticles(SendImages As Boolean)
        Using Connection As New SqlConnection(CurrentDatabase)
            Dim c As SqlCommand = Connection.CreateCommand
            Connection.Open()
            c.CommandText = "Insert into webshopqueue (ot,oid) select @Ot, articleid from articles where visibleonweb=1"
            If SendImages Then
                c.Parameters.AddWithValue("Ot", WebShop.ObjectType.ArticleWithImage)
            Else
                c.Parameters.AddWithValue("Ot", WebShop.ObjectType.Article)
            End If
            c.ExecuteNonQuery()
            Connection.Close()
        End Using
        RunUpdater()
    End Sub

    ''' <summary>
    ''' Collects the ids of visible articles, reads their extra image ids from a separate images
    ''' database, then queues each image as ExtraImage with one insert per id.
    ''' </summary>
    Public Shared Sub UpdateAllImages()
        'Setter inn alle extrabilder fra Article-databasen i WebshopQueue
        Dim visibleArticles As New List(Of String)
        Using Connection As New SqlConnection(CurrentDatabase)
            Using Command As New SqlCommand("select articleid from articles where visibleonweb=1", Connection)
                Connection.Open()
                Using r As SqlDataReader = Command.ExecuteReader
                    Do While r.Read()
                        visibleArticles.Add(r.GetInt32(0))
                    Loop
                End Using
            End Using
        End Using

        Dim allExtraImages As New List(Of Integer)
        Dim cnb As New SqlConnectionStringBuilder(CurrentDatabase)
        ' The images database is named by appending "Images" to the current catalog name; e.g.
        ' catalog Shop becomes ShopImages.
        cnb.InitialCatalog &= "Images"
        ' Skipped when no article is visible, which avoids building an empty IN () list.
        If visibleArticles.Count > 0 Then
            Using Connection As New SqlConnection(cnb.ConnectionString)
                ' The ids are joined into the IN list as text; they were read from an integer
                ' column above.
                Using Command As New SqlCommand($"Select ArticleImageId from ArticleImages where ArticleId in ({Strings.Join(visibleArticles.ToArray, ",")})", Connection)
                    Connection.Open()
                    Using r As SqlDataReader = Command.ExecuteReader
                        Do While r.Read()
                            allExtraImages.Add(r.GetInt32(0))
                        Loop
                    End Using
                End Using
            End Using
        End If

        Using connection As New SqlConnection(CurrentDatabase)
            Using command As New SqlCommand("Insert into webshopqueue (ot, oid) values (@ot, @oid)", connection)
                command.Parameters.AddWithValue("Ot", WebShop.ObjectType.ExtraImage)
                command.Parameters.Add("oid", SqlDbType.Int)
                connection.Open()

                ' The prepared command is reused, and only oid changes for each image id.
                For Each AutoID As Integer In allExtraImages
                    command.Parameters("oid").Value = AutoID
                    command.ExecuteNonQuery()
                Next
            End Using
        End Using

        RunUpdater()
    End Sub

    ''' <summary>
    ''' Handles saved events by mapping the saved object to a queue object type and id. An article
    ''' not visible on the web is queued only when its visibility just changed. Stock-related lines
    ''' are queued only when their article is visible. Customers are queued only when their web shop
    ''' customer id is above zero.
    ''' </summary>
    Public Shared Sub UpdateWebShop(sender As Object, e As SavedEventArgs)
        If TypeOf sender Is Article Then
            Dim art = DirectCast(sender, Article)
            If art.VisibleOnWeb Then
                ' A new image or a newly visible article needs the image sent too; e.g. an article
                ' just made visible is queued as ArticleWithImage, and each of its extra images is
                ' queued as well.
                If art.ImageChanged OrElse art.VisibleOnWebChanged Then
                    UpdateWebShop(WebShop.ObjectType.ArticleWithImage, art.ID)
                Else
                    UpdateWebShop(WebShop.ObjectType.Article, art.ID)
                End If
                If art.VisibleOnWebChanged Then
                    For Each i In art.Images
                        UpdateWebShop(WebShop.ObjectType.ExtraImage, i.ID)
                    Next
                End If
            ElseIf art.VisibleOnWebChanged Then 'Var synlig og ble ikke synlig, oppdaterer for å få ap. ikke til
                UpdateWebShop(WebShop.ObjectType.Article, art.ID)
            End If
        ElseIf TypeOf sender Is WebArticleGroup1 OrElse TypeOf sender Is MainGroup Then
            UpdateWebShop(WebShop.ObjectType.Group1, DirectCast(sender, ObjectBase).ID)
        ElseIf TypeOf sender Is WebArticleGroup2 OrElse TypeOf sender Is ArticleGroup2 Then
            UpdateWebShop(WebShop.ObjectType.Group2, DirectCast(sender, ObjectBase).ID)
        ElseIf TypeOf sender Is WebArticleGroup3 OrElse TypeOf sender Is ArticleGroup3 Then
            UpdateWebShop(WebShop.ObjectType.Group3, DirectCast(sender, ObjectBase).ID)
        ElseIf TypeOf sender Is Manufacturer Then
            UpdateWebShop(WebShop.ObjectType.Manufacturer, DirectCast(sender, Manufacturer).ID)
        ElseIf TypeOf sender Is ALTALIOColor Then
            UpdateWebShop(WebShop.ObjectType.Color, DirectCast(sender, ALTALIOColor).ID)
        ElseIf TypeOf sender Is Size Then
            UpdateWebShop(WebShop.ObjectType.Size, DirectCast(sender, Size).ID)
        ElseIf TypeOf sender Is OrderLine Then
            Dim ol = DirectCast(sender, OrderLine)
            If ol.Article.VisibleOnWeb Then UpdateWebShop(WebShop.ObjectType.ArticleStockCount, ol.Article.ID)
        ElseIf TypeOf sender Is StockOrderLine Then
            Dim ol = DirectCast(sender, StockOrderLine)
            ' A stock order line counts only when StockChanged converts to True.
            If ol.Article.VisibleOnWeb AndAlso System.Convert.ToBoolean(ol.StockChanged) Then UpdateWebShop(WebShop.ObjectType.ArticleStockCount, ol.Article.ID)
        ElseIf TypeOf sender Is PurchaseOrderLine Then
            Dim ol = DirectCast(sender, PurchaseOrderLine)
            If ol.Article.VisibleOnWeb Then UpdateWebShop(WebShop.ObjectType.ArticleStockCount, ol.Article.ID)
        ElseIf TypeOf sender Is ArticleImage Then
            Dim i = DirectCast(sender, ArticleImage)
            If i.Article.VisibleOnWeb Then UpdateWebShop(WebShop.ObjectType.ExtraImage, i.ID)
        ElseIf TypeOf sender Is CustomerDiscount Then
            Dim cd = DirectCast(sender, CustomerDiscount)
            UpdateWebShop(WebShop.ObjectType.Discount, cd.ID)
        ElseIf TypeOf sender Is Customer Then
            Dim c = DirectCast(sender, Customer)
            If c.WebshopCustomerId > 0 Then UpdateWebShop(WebShop.ObjectType.Customer, c.ID)
        ElseIf TypeOf sender Is StockTransferOrderLine Then
            Dim ol = DirectCast(sender, StockTransferOrderLine)
            ' A transfer line updates stock only once its purchase order is fully received.
            If ol.Article.VisibleOnWeb AndAlso ol.PurchaseOrder.AllReceived Then UpdateWebShop(WebShop.ObjectType.ArticleStockCount, ol.Article.ID)
        ElseIf TypeOf sender Is ProductLine Then
            Dim p = DirectCast(sender, ProductLine)
            UpdateWebShop(WebShop.ObjectType.ProductLine, p.ID)
        End If
    End Sub

    ''' <summary>
    ''' Handles deleted events. Articles, extra images and discounts get their delete types, while a
    ''' deleted order line requeues its article's stock count instead. Other types are ignored.
    ''' </summary>
    Public Shared Sub UpdateWebShop(sender As Object, e As DeletedEventArgs)
        If TypeOf sender Is Article Then
            Dim art = DirectCast(sender, Article)
            UpdateWebShop(WebShop.ObjectType.DeleteArticle, art.ID)
        ElseIf TypeOf sender Is OrderLine Then
            Dim ol = DirectCast(sender, OrderLine)
            If ol.Article.VisibleOnWeb Then UpdateWebShop(WebShop.ObjectType.ArticleStockCount, ol.Article.ID)
        ElseIf TypeOf sender Is ArticleImage Then
            Dim i = DirectCast(sender, ArticleImage)
            UpdateWebShop(WebShop.ObjectType.DeleteExtraImage, i.ID)
        ElseIf TypeOf sender Is CustomerDiscount Then
            Dim cd = DirectCast(sender, CustomerDiscount)
            UpdateWebShop(WebShop.ObjectType.DeleteDiscount, cd.ID)
        End If
    End Sub

    ''' <summary>
    ''' Entry point for a single change: the change is stored in the queue first, then the worker is
    ''' started if it is idle.
    ''' </summary>
    Public Shared Sub UpdateWebShop(ot As WebShop.ObjectType, ID As Integer)
        AddToWebShopQueue(ot, ID)
        RunUpdater()
    End Sub

    ''' <summary>
    ''' Adds or refreshes one queue item keyed by ot and oid. A matching row has returnmessage and
    ''' retrytime cleared and info replaced, which makes a failed item due again at once; only when
    ''' no row matched is a new one inserted. E.g. a stock item waiting an hour after an error is
    ''' retried on the next pass after a new save.
    ''' </summary>
    Private Shared Sub AddToWebShopQueue(ot As WebShop.ObjectType, ID As Integer, Optional info As String = Nothing)
        Using Connection As New SqlConnection(CurrentDatabase)
            Dim c As SqlCommand = Connection.CreateCommand
            ' readpast skips a row the worker has locked, so such a row counts as not found and a
            ' second row is inserted.
            c.CommandText = "update webshopqueue set returnmessage=null, retrytime=null, info=@info from webshopqueue with (index(IDX_WebshopQueue_Sort), updlock, readpast) where ot=@ot and oid=@oid"
            c.Parameters.AddWithValue("ot", ot)
            c.Parameters.AddWithValue("oid", ID)
            ' The value is cast to Object so that Nothing is passed as DBNull; the parameter size
            ' is set to 8000.
            c.Parameters.AddWithValue("info", CType(If(info Is Nothing, DBNull.Value, info), Object)).Size = 8000
            Connection.Open()
            If c.ExecuteNonQuery = 0 Then
                c.CommandText = "Insert into webshopqueue (ot,oid,info) values (@ot, @oid,@info)"
                c.ExecuteNonQuery()
            End If
            Connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' True only while the worker exists and is running.
    ''' </summary>
    Public Shared ReadOnly Property IsQueueRunning As Boolean
        Get
            If Not mWorker Is Nothing Then
                If mWorker.IsBusy Then Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Creates the worker and its handlers on first use, then starts it unless it is already busy.
    ''' QueueShouldRun is set first, so a worker that is already running is restarted by
    ''' QueueWorkerComplete when it ends and picks up the item just queued.
    ''' </summary>
    Public Shared Sub RunUpdater()
        If mWorker Is Nothing Then
            mWorker = New BackgroundWorker()
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf Updater
            AddHandler mWorker.RunWorkerCompleted, AddressOf QueueWorkerComplete
        End If
        QueueShouldRun = True
        Try
            ' A start failure is logged instead of thrown, so the save or delete that triggered it
            ' carries on.
            If Not mWorker.IsBusy Then mWorker.RunWorkerAsync()
        Catch ex As Exception
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Køen feilet ved oppstart: " & ex.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the drain loop ends, and a cancel is only logged. An unhandled error schedules one
    ''' restart after 5 minutes. An integer Result, which Updater sets when items fail, schedules
    ''' one restart after that many minutes.
    ''' </summary>
    Private Shared Sub QueueWorkerComplete(sender As Object, e As RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Køen ble kansellert", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Else
            If e.Error IsNot Nothing Then
                Dim t As New Timers.Timer(300000) '5 min = 60000ms/min*5
                AddHandler t.Elapsed, Sub() RunUpdater()
                ' With AutoReset False the timer fires once, and this second handler disposes of
                ' it after it fires.
                AddHandler t.Elapsed, Sub(timerSender, args) timerSender.Close()
                t.AutoReset = False
                t.Start()
                Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, "Køen fikk feilmelding (starter igjen om 5 min): " & e.Error.Message, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
            ElseIf e.Result IsNot Nothing Then
                If TypeOf e.Result Is Integer Then
                    ' Converts minutes to milliseconds; e.g. Result 5 gives 300000 and Result 60
                    ' gives 3600000.
                    Dim t As New Timers.Timer(CInt(e.Result) * 60000)
                    AddHandler t.Elapsed, Sub() RunUpdater()
                    AddHandler t.Elapsed, Sub(timerSender, args) timerSender.Close()
                    t.AutoReset = False
                    t.Start()
                    Log.WriteLog(LogTypeEnum.WebShop, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, $"Køen fikk feilmelding fra nettbutikken (starter igjen om {e.Result} min)", 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                End If
            End If
            ' Checked even after a timer was set, so a run can be followed by both an immediate
            ' restart and a timed one.
            If QueueShouldRun Then RunUpdater()
        End If
    End Sub

    ''' <summary>
    ''' Drains the queue on the worker thread over one connection. Each pass takes one due row
    ''' inside its own transaction, processes it and commits. The loop stops when no due row is left
    ''' or cancellation is requested.
    ''' </summary>
    Private Shared Sub Updater(sender As Object, e As DoWorkEventArgs)
        Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
        Using Connection As New SqlConnection(CurrentDatabase)
            Connection.Open()
            Dim MoreInQueue As Boolean = True
            Do While MoreInQueue
                If worker.CancellationPending = True Then
                    ' Set the e.Cancel flag so that the WorkerCompleted event
                    ' knows that the process was canceled.
                    e.Cancel = True
                    Exit Sub
                Else
                    ' Cleared at the start of each pass; RunUpdater sets it again if new work
                    ' arrives while this pass runs, which triggers a restart after completion.
                    QueueShouldRun = False

                    ' The transaction keeps the updlock on the selected row until Commit, so other
                    ' sessions reading with readpast skip that row.
                    Dim CurrentTransaction As SqlTransaction = Connection.BeginTransaction
                    Dim c2 As SqlCommand = Connection.CreateCommand
                    c2.Transaction = CurrentTransaction

                    ' When web orders must not be downloaded, whether by the global setting or the
                    ' machine group's, rows with ot 9 are left out.
                    If GetDoNotDownloadWeborders() OrElse SelviFenGroup.MachineDtg.MachineGroup.DoNotDownloadWebOrders Then
                        ' A row is due if it has never failed (returnmessage null) or its retry
                        ' time has passed. A PermanentError row has retrytime null, so it is not
                        ' picked again until AddToWebShopQueue clears its message.
                        c2.CommandText = "Select top 1 webshopqueueid, ot, oid, info from webshopqueue with (index(IDX_WebshopQueue_Sort), updlock, readpast)" &
                            " where ot<>9 and (returnmessage is null or retrytime<getdate())"
                    Else
                        c2.CommandText = "Select top 1 webshopqueueid, ot, oid, info from webshopqueue with (index(IDX_WebshopQueue_Sort), updlock, readpast)" &
                             " where returnmessage is null or retrytime<getdate()"
                    End If
                    Dim r As SqlDataReader = c2.ExecuteReader
                    MoreInQueue = r.Read
                    If MoreInQueue Then
                        'Henter alle variable ut av datareader
                        Dim WebShopQueueID As Integer = r.GetInt32(0)
                        Dim Ot As WebShop.ObjectType = CType(r.GetInt32(1), WebShop.ObjectType)
                        Dim ID As Integer = r.GetInt32(2)
                        Dim Info As String = If(r.IsDBNull(3), String.Empty, r.GetString(3))
                        ' The reader is closed before the send methods run and before c2 is reused
                        ' on the same connection for the delete or update.
                        r.Close()

                        ' Each send method returns a WebshopFunctionResult. An unknown type
                        ' becomes a PermanentError, so the row is parked rather than retried.
                        Dim res As WebshopFunctionResult
                        Try
                            Select Case Ot
                                Case WebShop.ObjectType.Article
                                    res = SendArticle(ID)
                                Case WebShop.ObjectType.Group1
                                    res = UpdateGroup1(ID)
                                Case WebShop.ObjectType.Group2
                                    res = UpdateGroup2(ID)
                                Case WebShop.ObjectType.Group3
                                    res = UpdateGroup3(ID)
                                Case WebShop.ObjectType.Manufacturer
                                    res = UpdateManufacturer(ID)
                                Case WebShop.ObjectType.Size
                                    res = UpdateSize(ID)
                                Case WebShop.ObjectType.Color
                                    res = UpdateColor(ID)
                                Case WebShop.ObjectType.ArticleStockCount
                                    res = UpdateStockCount(ID)
                                Case WebShop.ObjectType.GetOrders
                                    res = GetOrders(ID)
                                Case WebShop.ObjectType.FailedOrder
                                    res = UpdateOrderStatus(ID, Info, WebshopOrderStatus.FailMessageToAdmin)
                                Case WebShop.ObjectType.ArticleWithImage
                                    res = SendArticleWithImage(ID)
                                Case WebShop.ObjectType.SendImage
                                    res = SendImage(ID)
                                Case WebShop.ObjectType.DeleteArticle
                                    res = DeleteArticle(ID)
                                Case WebShop.ObjectType.ReportTurnover
                                    res = ReportTurnover()
                                Case WebShop.ObjectType.ExtraImage
                                    res = UpdateExtraImage(ID)
                                Case WebShop.ObjectType.DeleteExtraImage
                                    res = DeleteExtraImage(ID)
                                Case WebShop.ObjectType.FailInformCustomer
                                    res = UpdateOrderStatus(ID, Info, WebshopOrderStatus.FailMessageToCustomer)
                                Case WebShop.ObjectType.ResendCreditApplicant
                                    res = UpdateOrderStatus(ID, Info, WebshopOrderStatus.ResendCreditApplicant)
                                Case WebShop.ObjectType.Discount
                                    res = SendDiscount(ID, False)
                                Case WebShop.ObjectType.DeleteDiscount
                                    res = SendDiscount(ID, True)
                                Case WebShop.ObjectType.Customer
                                    res = SendCustomerInfo(ID)
                                Case WebShop.ObjectType.OrderReceivedOK
                                    res = UpdateOrderStatus(ID, Info, WebshopOrderStatus.ReceivedALTALIO)
                                Case WebShop.ObjectType.ProductLine
                                    res = UpdateProductLine(ID)
                                Case Else
                                    res = New WebshopFunctionResult(OperationResult.PermanentError, "Ukjent oppdateringstype")
                            End Select
                        Catch ex As WebException
                            If ex.Status = WebExceptionStatus.Timeout Then
                                res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                            End If
                            res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                        Catch ex As InvalidOperationException
                            res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                        Catch ex As SoapException
                            res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                        Catch ex As Exception
                            res = New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainSoon, "Funksjonen feilet. Ta kontakt med webshopleverandør (" & ex.Message & ")")
                        End Try

                        ' Success removes the row. Any other result keeps it, with the message and
                        ' a retry time chosen by the kind of result.
                        If res.OperationResult = OperationResult.OK Then
                            c2.CommandText = "delete from webshopqueue where webshopqueueid=" & WebShopQueueID
                            c2.ExecuteNonQuery()
                        Else
                            c2.Parameters.AddWithValue("message", res.Message).Size = 8000
                            Select Case res.OperationResult
                                Case OperationResult.PermanentError
                                    c2.CommandText = "update webshopqueue set returnmessage=@message, retrytime=null where webshopqueueid=" & WebShopQueueID
                                Case OperationResult.TemporaryError_TryAgainSoon
                                    ' Retries the row in 5 minutes and sets the restart delay to
                                    ' 5, replacing any larger delay set earlier in this run.
                                    c2.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(minute, 5, getdate()) where webshopqueueid=" & WebShopQueueID
                                    e.Result = 5 'Tid til neste kjøring
                                Case OperationResult.TemporaryError_TryAgainLater
                                    'Vise feilmelding og prøve igjen om 1 time
                                    c2.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(hour, 1, getdate()) where webshopqueueid=" & WebShopQueueID
                                    ' Sets the restart delay to 60 unless a shorter one is already
                                    ' set; e.g. a 5 from an earlier item stays 5, because 5 is not
                                    ' above 60.
                                    If e.Result Is Nothing Then
                                        e.Result = 60
                                    Else
                                        If e.Result > 60 Then e.Result = 60
                                    End If
                                ' Sets a retry time one day ahead but leaves the restart delay
                                ' unchanged, so this alone schedules no timed restart.
                                Case OperationResult.TemporaryError_TryAgainTomorrow
                                    'Vise feilmelding og prøve først igjen neste dag
                                    c2.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(day, 1, getdate()) where webshopqueueid=" & WebShopQueueID
                                ' Any other result is treated like TryAgainLater, with a one-hour
                                ' retry and a restart delay of at most 60.
                                Case Else
                                    'Vise feilmelding og prøve igjen om 1 time
                                    c2.CommandText = "update webshopqueue set returnmessage=@message, retrytime=dateadd(hour, 1, getdate()) where webshopqueueid=" & WebShopQueueID
                                    If e.Result Is Nothing Then
                                        e.Result = 60
                                    Else
                                        If e.Result > 60 Then e.Result = 60
                                    End If
                            End Select
                            c2.ExecuteNonQuery()
                        End If
                        ' Commit makes the delete or update permanent and releases the row lock
                        ' before the next pass.
                        CurrentTransaction.Commit()
                    Else
                        ' No row is due, so MoreInQueue is False and the loop ends, letting the
                        ' worker complete.
                        r.Close()
                    End If
                End If
            Loop
        End Using
    End Sub

End Class
