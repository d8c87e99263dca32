' Stores alternative payment methods in the CustomPaymentMethods table and runs a payment for one
' of them through an online payment service. CustomPaymentMethod follows the ObjectBase pattern:
' constructors or GetList fill it from a reader, FetchMe, SaveMe and DeleteMe use the shared
' connection, and ValidateMe keeps a rule dictionary that feeds IDataErrorInfo. The nested
' provider class reads the method's Settings JSON for extra request headers and the provider name.
' StartPayment then runs DoWork on a BackgroundWorker, which posts the order, raises the link and
' QR code, and polls until an approval or cancellation status arrives. RunWorkerCompleted turns
' the worker's outcome into one PaymentFinished event and frees the worker so another payment can
' start.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net
Imports PELLANOR
Imports MobilePayment
Imports RestSharp

''' <summary>
''' A payment method row. Its only validation rule is a non-blank name, and an invalid object
''' refuses to save.
''' </summary>
<ALTALIOClassAttribute("Id,Name,Account,RequestAmount,Active,Provider,Settings", "Name", "Alternativ betalingsmetode", "Alternative betalingsmetoder")>
Public Class CustomPaymentMethod
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "Private Members"
    Private mName As String
    Private mActive As Boolean
    Private mProvider As String
    Private mSettings As String
    Private mAccount As Integer
    Private mRequestAmount As Boolean
    ''' <summary>
    ''' Error text built by ValidateMe by joining every failing rule with line breaks; it is empty
    ''' when the object is valid.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Maps a property name to its rule message. An entry exists only while that rule fails, which
    ''' is what the Item indexer reports per column.
    ''' </summary>
    Private ReadOnly mRules As New Dictionary(Of String, String)
    ''' <summary>
    ''' Column order here is the order FillFromReader reads by position, so adding or moving a
    ''' column means changing both.
    ''' </summary>
    Private Shared BaseSQL As String = "Select CustomPaymentMethodId, Name, Active, Provider, Settings, Account, RequestAmount from CustomPaymentMethods"
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 skips the database. If no row matches, the object falls back to Init defaults
    ''' rather than failing.
    ''' </summary>
    Public Sub New(ID As Integer)
        MyBase.New()

        If ID = 0 OrElse Not FetchMe(CType(Nothing, SqlClient.SqlDataReader), "CustomPaymentMethodId=" & CStr(ID), True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Starts from defaults, then sets Name through the property so validation runs; a non-blank
    ''' name makes the object valid.
    ''' </summary>
    Public Sub New(Name As String)
        MyBase.New()

        Init()

        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Used by GetList for each row. The row comes from the database, so it is marked valid without
    ''' running ValidateMe.
    ''' </summary>
    Protected Sub New(FromSqlReader As SqlClient.SqlDataReader)
        MyBase.New()

        FillFromReader(FromSqlReader)

        ' Assign Sql Id
        mSqlId = "CustomPaymentMethodId"
        mError = String.Empty
        mIsValid = True
    End Sub
#End Region

#Region "Public Properties"
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' ChangeProperty reports whether the value really changed, so notifications fire only
            ' on a real change. Name is the only property that revalidates because it carries the
            ' only rule.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Aktiv")>
    Public Property Active As Boolean
        Get
            Return mActive
        End Get
        Set(value As Boolean)
            If ChangeProperty(mActive, value) Then
                OnPropertyChange("Active")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Tilbyder")>
    Public Property Provider As String
        Get
            Return mProvider
        End Get
        Set(value As String)
            If ChangeProperty(mProvider, value) Then
                OnPropertyChange("Provider")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Innstillinger")>
    Public Property Settings As String
        Get
            Return mSettings
        End Get
        Set(value As String)
            If ChangeProperty(mSettings, value) Then
                OnPropertyChange("Settings")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Regnskapskonto")>
    Public Property Account As Integer
        Get
            Return mAccount
        End Get
        Set(value As Integer)
            If ChangeProperty(mAccount, value) Then
                OnPropertyChange("Account")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Be om beløp")>
    Public Property RequestAmount As Boolean
        Get
            Return mRequestAmount
        End Get
        Set(value As Boolean)
            If ChangeProperty(mRequestAmount, value) Then
                OnPropertyChange("RequestAmount")
            End If
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Deletes by ID on the shared connection, which is closed again whether the delete succeeds or
    ''' fails.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        SqlCmd.Parameters.AddWithValue("CustomPaymentMethodId", mID)
        SqlCmd.CommandText = "Delete from CustomPaymentMethods where CustomPaymentMethodId=@CustomPaymentMethodId"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch sqlex As SqlException
            ' Error 547 is turned into a warning naming this method and the table taken from the
            ' message. Any other SQL error is rethrown unchanged.
            If sqlex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(sqlex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads columns by position in BaseSQL order. A database null in any column makes the typed
    ''' getter throw.
    ''' </summary>
    Protected Sub FillFromReader(SqlReader As SqlClient.SqlDataReader)
        mID = SqlReader.GetInt32(0)
        mName = SqlReader.GetString(1)
        mActive = SqlReader.GetBoolean(2)
        mProvider = SqlReader.GetString(3)
        mSettings = SqlReader.GetString(4)
        mAccount = SqlReader.GetInt32(5)
        mRequestAmount = SqlReader.GetBoolean(6)
    End Sub

    ''' <summary>
    ''' Filter is appended as raw SQL after "where", and a null or empty filter returns every row.
    ''' Each row becomes an object through the reader constructor, on a connection of its own that
    ''' is disposed when done.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of CustomPaymentMethod)
        Dim Ls As New List(Of CustomPaymentMethod)
        Using SqlCon As New SqlConnection(Database.CurrentDatabase)
            Using SqlCmd As New SqlCommand(BaseSQL, SqlCon)
                If Not String.IsNullOrEmpty(Filter) Then SqlCmd.CommandText += " where " & Filter

                SqlCon.Open()
                Using SqlRead As SqlDataReader = SqlCmd.ExecuteReader
                    While SqlRead.Read
                        Ls.Add(New CustomPaymentMethod(SqlRead))
                    End While
                End Using
            End Using
        End Using
        Return Ls
    End Function
#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Reads only the first row. When no reader is passed in, it opens one on the shared connection
    ''' with CloseConnection, so closing the reader also closes the connection.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlCmd.CommandText = BaseSQL
            If Filter <> "" Then SqlCmd.CommandText += " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            Dim OldId As Integer = mID

            FillFromReader(SqlReader)

            ' Cleanup
            If CloseReader Then SqlReader.Close()
            ' After loading, the object counts as unchanged and original and is revalidated. A
            ' property change with an empty name tells bindings that every property may have
            ' changed, and IdChanged fires only when a different row was loaded.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Original)
            ValidateMe()
            If mID <> OldId Then OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        End If

        ' With no row, the reader is closed even when the caller passed one in and asked not to
        ' close it.
        SqlReader.Close()
        Return False
    End Function

    ''' <summary>
    ''' A new object (ID 0) is inserted and gets its ID from the OUTPUT clause, raising the ID
    ''' notifications; an existing one is updated by ID. An invalid object throws a warning carrying
    ''' the current error text.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim sqlcmd As SqlCommand = SqlCon.CreateCommand

            sqlcmd.Parameters.AddWithValue("Name", mName).Size = 50
            sqlcmd.Parameters.Add("Active", SqlDbType.Bit).Value = mActive
            sqlcmd.Parameters.Add("Provider", SqlDbType.NVarChar).Value = mProvider
            sqlcmd.Parameters.Add("Settings", SqlDbType.VarChar).Value = mSettings
            sqlcmd.Parameters.Add("Account", SqlDbType.Int).Value = mAccount
            sqlcmd.Parameters.Add("RequestAmount", SqlDbType.Bit).Value = mRequestAmount

            If mID = 0 Then
                sqlcmd.CommandText = "Insert into CustomPaymentMethods (Name, Active, Provider, Settings, Account, RequestAmount) output inserted.CustomPaymentMethodId Values (@Name, @Active, @Provider, @Settings, @Account, @RequestAmount)"
                ChangeProperty(mID, Convert.ToInt32(sqlcmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                sqlcmd.Parameters.AddWithValue("CustomPaymentMethodId", mID)
                sqlcmd.CommandText = "Update CustomPaymentMethods set Name=@Name, Active=@Active, Provider=@Provider, Settings=@Settings, Account=@Account, RequestAmount=@RequestAmount where CustomPaymentMethodId=@CustomPaymentMethodId"
                sqlcmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Betalingsmetoden er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Sets defaults for a new object: active, requesting an amount, empty texts. ValidateMe then
    ''' marks it invalid until a name is given.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "CustomPaymentMethodId"

        mName = String.Empty
        mActive = True
        mProvider = String.Empty
        mSettings = String.Empty
        mRequestAmount = True

        ValidateMe()
    End Sub

    ''' <summary>
    ''' Same defaults as InitMe, but Account is also reset to 0.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mActive = True
        mProvider = String.Empty
        mSettings = String.Empty
        mAccount = 0
        mRequestAmount = True

        ValidateMe()
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Example: with a blank name the dictionary holds one message, Error becomes that text and the
    ''' object is invalid. After a name is set, the entry is removed, Error is cleared and the
    ''' object becomes valid. The "Error" change is raised only when the text actually changes.
    ''' </summary>
    Protected Sub ValidateMe()
        ' Rule validation
        If String.IsNullOrWhiteSpace(mName) Then
            mRules("Name") = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If

        If mRules.Count > 0 Then
            ' Update Error
            Dim s(mRules.Count) As String
            Dim NewError As String
            mRules.Values.CopyTo(s, 0)
            NewError = Join(s, vbCrLf)
            If mError <> NewError Then
                mError = NewError
                OnPropertyChange("Error")
            End If

            ' Invalidate object
            SetIsValid(False)
        Else
            ' Clear error
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If

            SetIsValid(True)
        End If
    End Sub
#End Region

#Region "IDataErrorInfo Support"
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the failing rule message for a column, or an empty string, so bound controls can
    ''' flag the Name field.
    ''' </summary>
    Default ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return If(mRules.ContainsKey(columnName), mRules(columnName), String.Empty)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Lets a method show by its name wherever it is turned into text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Runs one payment at a time for a payment method against the service, with Status holding the
    ''' latest progress text. StatusChanged and PaymentInfoReceived are raised from inside DoWork,
    ''' which BackgroundWorker runs on a pool thread. PaymentFinished comes from the completion
    ''' handler, which runs on the starting thread's context when it has one.
    ''' </summary>
    Public Class ALTALIOCustomPaymentProvider
        Public Property Status As String
        Public Event StatusChanged As EventHandler(Of EventArgs)
        Public Event PaymentFinished As EventHandler(Of PaymentFinishedEventArgs)
        Public Event PaymentInfoReceived As EventHandler(Of PaymentInfoReceivedEventArgs)
        Public Event PaymentInfoNeeded As EventHandler(Of PaymentInfoNeededEventArgs)
        Private mWorker As BackgroundWorker

        Const Uri As String = "https://paymentapi.example/"
        Dim Client As New RestSharp.RestClient(Uri)
        Dim mProvider As String

        Public Sub New(cpm As CustomPaymentMethod)
            ' Both timeouts are 5000 ms, so a slow call ends as a timeout instead of blocking the
            ' worker.
            Client.ReadWriteTimeout = 5000
            Client.Timeout = 5000
            ' add default header, to pass default authentication
            Client.AddDefaultHeader("x-client-id", "<client-id>")
            Client.AddDefaultHeader("x-altalio-secret", "<client-secret>")

            ' The Settings JSON supplies the headers sent with every request and the provider name
            ' used in each URL. If it yields no object, no extra headers are added and the
            ' provider stays Nothing.
            Dim settings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ProviderSettings)(cpm.Settings)
            If settings?.ProviderHeaders IsNot Nothing Then
                For Each kvp In settings.ProviderHeaders
                    Client.AddDefaultHeader(kvp.Key, kvp.Value)
                Next
            End If
            mProvider = settings?.Provider
        End Sub

        ''' <summary>
        ''' Returns False while a payment is already running, because mWorker is cleared only in
        ''' RunWorkerCompleted. An unsaved order (ID 0) is saved first so its ID can serve as the
        ''' merchant order number; its order type is set to None for the save and put back
        ''' afterwards.
        ''' </summary>
        Public Function StartPayment(order As Order) As Boolean
            If mWorker IsNot Nothing Then Return False

            If order.ID = 0 Then
                Dim cur = order.OrderType
                order.SetOrderType(OrderType.None)
                order.AcceptChanges()
                order.SetOrderType(cur)
            End If

            mWorker = New BackgroundWorker()
            mWorker.WorkerSupportsCancellation = True
            AddHandler mWorker.DoWork, AddressOf DoWork
            AddHandler mWorker.RunWorkerCompleted, AddressOf RunWorkerCompleted

            mWorker.RunWorkerAsync(New Tuple(Of String, Order)("Svea", order))

            Return True
        End Function

        ''' <summary>
        ''' This only asks the worker to stop. DoWork then posts a cancel request to the service and
        ''' keeps polling until the service reports the sale cancelled, so PaymentFinished follows
        ''' later.
        ''' </summary>
        Public Function AbortPayment() As Boolean
            If mWorker Is Nothing Then Return False

            mWorker.CancelAsync()
            Return True
        End Function

        Private Sub DoWork(sender As Object, e As DoWorkEventArgs)
            Dim bw As BackgroundWorker = CType(sender, BackgroundWorker)
            Dim tpl = CType(e.Argument, Tuple(Of String, Order))
            Dim order = tpl.Item2

            Dim request As RestRequest = New RestSharp.RestRequest("api/PaymentOrder/{provider}/create", RestSharp.Method.POST)
            request.AddUrlSegment("provider", mProvider)
            ' The merchant order number is the order's ID, so the later status and cancel calls
            ' find the same order by it.
            Dim paymentOrder As New PaymentOrder With {
                .merchantOrderNumber = CStr(order.ID),
                .countryCode = "NO",
                .currency = "NOK",
                .callbackUri = "http://www.company.example",
                .termsUri = "http://www.company.example"
            }
            ' Amounts are sent as whole hundredths. For example, a count of 2.5 becomes 250, a
            ' price of 199.90 becomes 19990, VAT 25 becomes 2500 and a 10 discount becomes 1000.
            For Each ordl In order.OrderLines
                Dim newol = New PaymentOrder.OrderLine() With {
                    .articleNumber = ordl.ArticleNo,
                    .name = ordl.Description,
                    .quantity = CLng(ordl.Count * 100),
                    .unitPrice = CLng(ordl.Price * 100),
                    .vatPercent = CLng(ordl.VatPercentage * 100),
                    .discountPercent = CLng(ordl.Discount * 100)
                }
                paymentOrder.orderlines.Add(newol)
            Next
            request.AddJsonBody(paymentOrder)
            Dim response = Client.Execute(Of Response(Of PaymentOrder))(request)

            ' Retries while the call timed out, the service answered with status 500 or higher, or
            ' no HTTP status came back with a transport error; a 4xx answer ends the loop. Each
            ' retry waits a second and can be cancelled, which returns without a result.
            While Not (response.ResponseStatus <> ResponseStatus.TimedOut AndAlso response.StatusCode < 500) OrElse (response.StatusCode = 0 AndAlso response.ResponseStatus = ResponseStatus.Error)
                If bw.CancellationPending = True Then
                    e.Cancel = True
                    Return
                Else
                    Me.Status = "Sender ordre..."
                    RaiseEvent StatusChanged(Me, New EventArgs)
                    Threading.Thread.Sleep(1000)
                    Me.Status = "Sender ordre (Forsøk " & CStr(request.Attempts) & ")"
                    RaiseEvent StatusChanged(Me, New EventArgs)
                End If
                response = Client.Execute(Of Response(Of PaymentOrder))(request)
            End While

            ' On 200, the link in instoreUiUri is raised together with a QR code made from it. Any
            ' other status sets Status from the human message, or else the developer message, and
            ' ends with no result. RunWorkerCompleted reports that as declined, with this Status
            ' as its message.
            If response.StatusCode = HttpStatusCode.OK Then
                RaiseEvent PaymentInfoReceived(Me, New PaymentInfoReceivedEventArgs With {
                    .ShortLink = response.Data.data.instoreUiUri,
                    .Message = "Deeplink received",
                    .QR = Vipps.ShortUrl(response.Data.data.instoreUiUri)
                })
            Else
                If Not String.IsNullOrWhiteSpace(response.Data.humanMessage) Then
                    Me.Status = response.Data.humanMessage
                ElseIf Not String.IsNullOrWhiteSpace(response.Data.developerMessage) Then
                    Me.Status = response.Data.developerMessage
                End If
                Return
            End If

            Me.Status = "Venter på at kunde skal godkjenne..."
            RaiseEvent StatusChanged(Me, New EventArgs)
            ' Polls the order status once a second. Status 2 returns a result; 3 and 4 end as
            ' cancelled; 1, 5 and 6 only report progress; 0 and any other value keep polling
            ' silently. A reply without data, or with isSuccess false, also keeps the loop going.
            While Not e.Cancel
                request = New RestSharp.RestRequest("api/PaymentOrder/{provider}/{merchantOrderNumber}", RestSharp.Method.GET)
                request.AddUrlSegment("provider", mProvider)
                request.AddUrlSegment("merchantOrderNumber", CStr(order.ID))
                response = Client.Execute(Of Response(Of PaymentOrder))(request)
                If response?.Data?.data IsNot Nothing Then
                    If response.Data.isSuccess Then
                        Select Case response.Data.data.orderStatus
                            Case 0

                            Case 1
                                Me.Status = "Venter på at kunde skal godkjenne"
                                RaiseEvent StatusChanged(Me, New EventArgs)
                            Case 2
                                Me.Status = "Salget er godkjent"
                                ' Index 0 is the amount and index 1 the transaction ID;
                                ' RunWorkerCompleted reads them by these positions.
                                e.Result = New Object() {order.Amount, response.Data.data.providerOrderId}
                                Return
                            Case 3
                                Me.Status = "Salget ble avbrutt"
                                ' Setting e.Cancel makes RunWorkerCompleted see Cancelled and
                                ' report an abort with the Status text.
                                e.Cancel = True
                                Return
                            Case 4
                                Me.Status = "Salget avbrytt pga frist"
                                e.Cancel = True
                                Return
                            Case 5
                                Me.Status = "Status: Parital"
                                RaiseEvent StatusChanged(Me, New EventArgs)
                            Case 6
                                Me.Status = "Error: " & response.Data.humanMessage
                                RaiseEvent StatusChanged(Me, New EventArgs)
                        End Select
                    End If
                Else
                    Me.Status = "Mottok tomme verdier fra innløser. Sjekker igjen..."
                    RaiseEvent StatusChanged(Me, New EventArgs)
                End If

                ' While cancellation is pending, a cancel request is sent on every pass until the
                ' service reports status 3 or 4. A failed request is simply tried again on the
                ' next pass.
                If bw.CancellationPending = True Then
                    Me.Status = "Forsøker å avbryte."
                    RaiseEvent StatusChanged(Me, New EventArgs)

                    Dim req As New RestRequest("api/PaymentOrder/{provider}/cancel/{merchantOrderNumber}", Method.POST)
                    req.AddUrlSegment("provider", mProvider)
                    req.AddUrlSegment("merchantOrderNumber", CStr(order.ID))

                    Dim res As RestResponse(Of Response(Of Boolean)) = CType(Client.Execute(Of Response(Of Boolean))(req), RestResponse(Of Response(Of Boolean)))

                    If res.StatusCode = HttpStatusCode.OK Then
                        Me.Status = "Avbryt beskjed gitt"
                        RaiseEvent StatusChanged(Me, New EventArgs)
                    Else
                        Me.Status = "Kunne ikke avbryte (Forsøker på nytt)"
                        RaiseEvent StatusChanged(Me, New EventArgs)
                    End If
                End If

                Threading.Thread.Sleep(1000)
            End While
        End Sub


        ''' <summary>
        ''' Maps the outcome in this order: cancelled becomes Abort with the last Status, and an
        ''' exception becomes Declined with its message. No result also becomes Declined with the
        ''' last Status; otherwise the payment is Accepted with its amount and transaction ID.
        ''' Clearing mWorker afterwards is what lets StartPayment run again.
        ''' </summary>
        Private Sub RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
            Dim pfea As New PaymentFinishedEventArgs
            If e.Cancelled Then
                pfea.Message = Me.Status
                pfea.Result = PaymentResult.Abort
            ElseIf e.Error IsNot Nothing Then
                pfea.Message = "Betaling avvist grunnet feilmelding." & vbCrLf & "(" & e.Error.Message & ")"
                pfea.Result = PaymentResult.Declined
            ElseIf e.Result Is Nothing Then
                pfea.Message = Me.Status
                pfea.Result = PaymentResult.Declined
            Else
                pfea.Message = "Betaling gjennomført."
                pfea.TransactionId = CStr(e.Result(1))
                pfea.Amount = CDec(e.Result(0))
                pfea.Result = PaymentResult.Accepted
            End If
            RaiseEvent PaymentFinished(Me, pfea)
            mWorker.Dispose()
            mWorker = Nothing
        End Sub

        ''' <summary>
        ''' Builds new Settings JSON for a method. It keeps the existing headers, fixes the provider
        ''' type and name, asks the service which headers that provider needs and prompts the user
        ''' for each, passing the stored value or an empty string. A cancelled prompt keeps the old
        ''' value. A failed header request returns the settings unchanged apart from the fixed
        ''' fields.
        ''' </summary>
        Public Function GetSettings(cpm As CustomPaymentMethod) As String
            Dim settings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ProviderSettings)(cpm.Settings)
            If settings Is Nothing Then
                settings = New ProviderSettings()
            End If
            settings.ProviderType = "PaymentOrder"
            settings.Provider = "Svea"

            Dim request As New RestRequest("api/GetHeaders/{provider}", Method.GET)
            request.AddUrlSegment("provider", settings.Provider)
            Dim response = Client.Execute(Of List(Of SettingsKeyValuePairs))(request)
            If response.StatusCode = HttpStatusCode.OK Then
                If settings.ProviderHeaders Is Nothing Then
                    settings.ProviderHeaders = New Dictionary(Of String, String)
                End If
                For Each kvp In response.Data
                    Dim vwea As ValueWantedEventArgs
                    If settings.ProviderHeaders.ContainsKey(kvp.key) Then
                        vwea = New ValueWantedEventArgs(kvp.description, settings.ProviderHeaders(kvp.key), GetType(String), String.Empty)
                    Else
                        vwea = New ValueWantedEventArgs(kvp.description, String.Empty, GetType(String), String.Empty)
                    End If
                    UserInput.RaiseValueWanted(Me, vwea)
                    If Not vwea.Cancelled Then
                        settings.ProviderHeaders(kvp.key) = CStr(vwea.value)
                    End If
                Next
            End If

            Return Newtonsoft.Json.JsonConvert.SerializeObject(settings)
        End Function

        ''' <summary>
        ''' Shape of the Settings JSON stored on the method.
        ''' </summary>
        Public Class ProviderSettings
            Public Property ProviderType As String
            Public Property Provider As String
            Public Property ProviderHeaders As Dictionary(Of String, String)
        End Class

        ''' <summary>
        ''' Body of the create request and the data returned by the create and status calls; the
        ''' poll reads orderStatus and providerOrderId from it.
        ''' </summary>
        Public Class PaymentOrder
            Public Property providerOrderId As String
            Public Property merchantOrderNumber As String
            Public Property countryCode As String
            Public Property currency As String
            Public Property mobilePhoneNumber As String
            Public Property callbackUri As String
            Public Property termsUri As String
            Public Property instoreUiUri As String
            Public Property minutesUntilLinkExpires As Integer
            Public Property deferredDelivery As Boolean
            Public Property merchantName As String
            Public Property orderStatus As Integer

            ''' <summary>
            ''' Created up front so lines can be added straight away when the order is built.
            ''' </summary>
            Public Property orderlines As New List(Of OrderLine)
            Public Class OrderLine
                Public Property articleNumber As String
                Public Property name As String
                Public Property quantity As Long
                Public Property unitPrice As Long
                Public Property discountPercent As Long
                Public Property discountAmount As Long
                Public Property vatPercent As Long
                Public Property unit As String
                Public Property rowNumber As Integer
                Public Property merchantData As String
            End Class
        End Class

        ''' <summary>
        ''' Envelope that wraps every answer from the service. data holds the payload, and the two
        ''' messages explain failures.
        ''' </summary>
        Public Class Response(Of T)
            Public Property isSuccess As Boolean
            Public Property data As T
            Public Property humanMessage As String
            Public Property developerMessage As String
            Public Property code As Integer

        End Class

        ''' <summary>
        ''' One header the provider needs, as returned by the headers call. key names the header,
        ''' and description is shown in the prompt.
        ''' </summary>
        Public Class SettingsKeyValuePairs
            Public Property key As String
            Public Property dataType As String
            Public Property prompt As String
            Public Property description As String
        End Class
    End Class
End Class
