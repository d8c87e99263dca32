' Sends store customers, their credit status and applicable discounts to the online shop web
' service, fetches pending credit applicants back, and asks the shop to delete extra product
' images. Each web call builds a new service proxy, points it at mWsUrl when that is set, passes
' the shared id and password fields as credentials, and checks the reply through
' GetWebshopFunctionResult. The SendCustomerInfo overloads wrap a customer in a CreditApplicant,
' set credit approval from PaymentTerm.IsCOD, and all lead into SendCustomer. When the shop
' assigns a new customer id, SendCustomer writes it back to the local customer. WebShopQueue reads
' the sync queue table into memory, while WebshopEmailTemplate and WebShopStatus only hold values
' given to their constructors.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

Partial Public Class WebShop

    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum ObjectType
        None = 0
        Article = 1
        ArticleStockCount = 2
        Group1 = 3
        Group2 = 4
        Group3 = 5
        Manufacturer = 6
        Color = 7
        Size = 8
        GetOrders = 9
        FailedOrder = 10
        ArticleWithImage = 11
        SendImage = 12
        DeleteArticle = 13
        ReportTurnover = 14
        ExtraImage = 15
        DeleteExtraImage = 16
        FailInformCustomer = 17
        ResendCreditApplicant = 18
        Discount = 19
        DeleteDiscount = 20
        Customer = 21
        OrderReceivedOK = 22
        ProductLine = 23
    End Enum
    ''' <summary>
    ''' Classifies a web service reply; SendCustomer itself produces TemporaryError_TryAgainLater
    ''' when no customer is supplied.
    ''' </summary>
    Private Enum OperationResult
        OK = 0
        PermanentError = 1
        TemporaryError_TryAgainSoon = 2
        TemporaryError_TryAgainLater = 3
        TemporaryError_TryAgainTomorrow = 4
    End Enum
    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum QueueGetOrdersResponse
        DoNotExecute = 0
        QueueGetOrders = 1
        GetOrders = 2
    End Enum
    ''' <summary>
    ''' Immutable pair of outcome and text passed between the private helpers; the public methods
    ''' hand only the Message text back to their callers.
    ''' </summary>
    Private Class WebshopFunctionResult
        Sub New(operationResult As OperationResult, message As String)
            _OperationResult = operationResult
            _Message = message
        End Sub

        Public ReadOnly Property OperationResult As OperationResult
        Public ReadOnly Property Message As String
    End Class
    ''' <summary>
    ''' Asks the shop to delete extra image Id through sendImageColor, passing Id with the last flag
    ''' True and the other arguments empty, zero or False. An Id of zero or less makes no call and
    ''' returns OK with an empty message.
    ''' </summary>
    Private Shared Function DeleteExtraImage(Id As Integer) As WebshopFunctionResult
        Dim currentTime = Database.GetDateTime()
        If Id > 0 Then
            Dim ws As New no.obsatia.webshop.WebshopWSService()
            If mWsUrl <> String.Empty Then
                ws.Url = mWsUrl
            End If
            Dim response As no.obsatia.webshop.insertUpdateResponse = ws.sendImageColor(mObsatiaId, mPassword, Nothing, 0, False, 0, False, Id, True)
            Return GetWebshopFunctionResult(response)
        End If
        Return New WebshopFunctionResult(OperationResult.OK, String.Empty)
    End Function
    ''' <summary>
    ''' Resends a customer known only by its store id. Reading Customer creates it lazily with
    ''' IdChanged wired to LinkedIdChanged. ID is assigned first because the next lines read
    ''' PaymentTerm and WebshopCustomerId from that same Customer.
    ''' </summary>
    Private Shared Function SendCustomerInfo(Id As Integer) As WebshopFunctionResult
        Dim c As New CreditApplicant(New no.obsatia.webshop.customer())
        c.Customer.ID = Id
        c.CreditApproved = Not c.Customer.PaymentTerm.IsCOD
        ' SendCustomer sends contactId as deltaCustomerId, so the stored shop id must be copied
        ' here first.
        c.WebShopCustomer.contactId = c.Customer.WebshopCustomerId
        Return SendCustomer(c)
    End Function
    Public Shared Function SendCustomerInfo(Customer As Customer, WelcomeMessage As String) As String
        ' This constructor stores the given Customer directly, so unlike the Id overload no
        ' IdChanged handler is attached to it.
        Dim C As New CreditApplicant(Customer)
        C.CreditApproved = Not C.Customer.PaymentTerm.IsCOD
        C.WebShopCustomer.contactId = C.Customer.WebshopCustomerId
        C.WelcomeMessage = WelcomeMessage
        Return SendCustomerInfo(C)
    End Function
    ''' <summary>
    ''' Appends the shop's pending credit applicants to Customers without clearing it, returning
    ''' String.Empty on success. A missing list, a blank reply, a non-OK status or a reply with no
    ''' applicant list each return a non-empty message instead. An empty applicant array adds
    ''' nothing and still returns String.Empty.
    ''' </summary>
    Public Shared Function GetCreditApplicants(Customers As SmartList(Of CreditApplicant)) As String
        If Customers Is Nothing Then
            Return "Kundeliste er ikke satt"
        End If
        Dim currentTime = Database.GetDateTime()
        Dim ws As New no.obsatia.webshop.WebshopWSService()
        If mWsUrl <> String.Empty Then
            ws.Url = mWsUrl
        End If
        Dim result As no.obsatia.webshop.creditApplicantsReturn = ws.getCreditApplicants(mObsatiaId, mPassword)
        If result Is Nothing Then
            Return "Webshop returerte blankt svar"
        End If
        ' The status lives in insertUpdate of the reply and is checked before listCustomers is
        ' read.
        Dim response = GetWebshopFunctionResult(result.insertUpdate)
        If response.OperationResult <> OperationResult.OK Then
            Return response.Message
        End If

        If result.listCustomers Is Nothing Then
            Return "Ingen søknader"
        End If
        For Each c As no.obsatia.webshop.customer In result.listCustomers
            ' Each entry uses the constructor that leaves Customer to be created lazily on first
            ' access.
            Customers.Add(New CreditApplicant(c))
        Next
        Return String.Empty
    End Function
    Public Shared Function SendCustomerInfo(Customer As CreditApplicant) As String
        Return SendCustomer(Customer).Message
    End Function
    ''' <summary>
    ''' Builds a customerInfo from the applicant and its Customer, attaches every discount rule that
    ''' currently applies, sends it, and on success records a newly assigned shop id. A null
    ''' applicant makes no call and returns TemporaryError_TryAgainLater.
    ''' </summary>
    Private Shared Function SendCustomer(Customer As CreditApplicant) As WebshopFunctionResult
        If Customer Is Nothing Then
            Return New WebshopFunctionResult(OperationResult.TemporaryError_TryAgainLater, "Kunde er ikke satt")
        End If
        Dim currentTime = Database.GetDateTime()
        Dim ws As New no.obsatia.webshop.WebshopWSService()
        If mWsUrl <> String.Empty Then
            ws.Url = mWsUrl
        End If
        Dim cInfo As New no.obsatia.webshop.customerInfo()
        cInfo.creditApproved = Customer.CreditApproved
        cInfo.deltaCustomerId = Customer.WebShopCustomer.contactId
        cInfo.altalioCustomerId = Customer.Customer.ID
        cInfo.address1 = Customer.Customer.MailingAddress
        cInfo.address2 = Customer.Customer.MailingAddress2
        cInfo.postNo = Customer.Customer.MailingZip
        cInfo.postCity = Customer.Customer.MailingCity
        ' The generated XML serializer omits value fields whose Specified flag is False, so a
        ' country with a numeric code of 0 or less is left out rather than sent as 0.
        If Customer.Customer.MailingCountry.Numeric > 0 Then
            cInfo.countryCode = Customer.Customer.MailingCountry.Numeric
            cInfo.countryCodeSpecified = True
        End If
        cInfo.name = Customer.Customer.Name
        cInfo.email = Customer.Customer.Email
        cInfo.orgNo = Customer.Customer.CompanyNo
        cInfo.phoneNo = Customer.Customer.Telephone
        cInfo.customerGroup = New no.obsatia.webshop.customerGroup()
        cInfo.customerGroup.customerGroupId = Customer.Customer.CustomerGroup.ID
        cInfo.customerGroup.name = Customer.Customer.CustomerGroup.Name
        If Customer.WelcomeMessage IsNot Nothing Then
            ' Line breaks are sent as the literal characters backslash r backslash n, so the two
            ' lines Hi and there arrive as the single line Hi\r\nthere.
            cInfo.welcomeMessage = Customer.WelcomeMessage.Replace(vbCrLf, "\r\n")
        End If

        'Prisgrupper
        Dim discounts As New SmartList(Of CustomerDiscount)("(ValidUntil is null or ValidUntil>getdate()) and (CustomerGroupID is null or CustomerGroupID=" & Customer.Customer.CustomerGroup.ID & ") and (CustomerID is null or CustomerID=" & Customer.Customer.ID & ") order by ArticleID desc, ArticleGroup2ID desc, ArticleGroupID desc, ManufacturerId desc, CustomerID desc, CustomerGroupID desc, PriceType desc, Discount desc")
        ' The query above keeps rules that have not expired and whose customer group and customer
        ' are either null or this customer's. It sorts with the most specific columns first; SQL
        ' Server puts NULLs last in descending order, so a rule for article 10 precedes a general
        ' rule with no article. With no matches the upper bound is -1, giving an empty array, so
        ' an empty discount list is still sent.
        cInfo.listDiscounts = New no.obsatia.webshop.discount(discounts.Count - 1) {}
        ' Every field except discountId is flagged as specified, so even zero values are
        ' serialized rather than omitted.
        For i = 0 To discounts.Count - 1
            cInfo.listDiscounts(i) = New no.obsatia.webshop.discount()
            cInfo.listDiscounts(i).articleId = discounts(i).Article.ID
            cInfo.listDiscounts(i).articleIdSpecified = True
            cInfo.listDiscounts(i).categoryId = discounts(i).ArticleGroup.ID
            cInfo.listDiscounts(i).categoryIdSpecified = True
            cInfo.listDiscounts(i).category2Id = discounts(i).ArticleGroup2.ID
            cInfo.listDiscounts(i).category2IdSpecified = True
            cInfo.listDiscounts(i).manufacturerId = discounts(i).Manufacturer.ID
            cInfo.listDiscounts(i).manufacturerIdSpecified = True
            cInfo.listDiscounts(i).customerId = discounts(i).Customer.ID
            cInfo.listDiscounts(i).customerIdSpecified = True
            cInfo.listDiscounts(i).customerGroupId = discounts(i).CustomerGroup.ID
            cInfo.listDiscounts(i).customerGroupIdSpecified = True
            cInfo.listDiscounts(i).count = Convert.ToInt32(discounts(i).Count)
            cInfo.listDiscounts(i).countSpecified = True
            cInfo.listDiscounts(i).discount1 = discounts(i).Discount
            cInfo.listDiscounts(i).discount1Specified = True
            cInfo.listDiscounts(i).discountId = discounts(i).ID
            cInfo.listDiscounts(i).priceAdjustment = discounts(i).PriceAdjustment
            cInfo.listDiscounts(i).priceAdjustmentSpecified = True
            ' PriceType is sent as its underlying integer value.
            cInfo.listDiscounts(i).priceType = CInt(discounts(i).PriceType)
            cInfo.listDiscounts(i).priceTypeSpecified = True
            cInfo.listDiscounts(i).validUntil = discounts(i).ValidUntil
            cInfo.listDiscounts(i).validUntilSpecified = True
        Next

        Dim response As no.obsatia.webshop.insertUpdateResponse = ws.sendCustomerInfo(mObsatiaId, mPassword, cInfo)
        Dim returnObject = GetWebshopFunctionResult(response)
        ' On any non-OK result the local customer is left untouched and nothing is saved.
        If returnObject.OperationResult <> OperationResult.OK Then
            Return returnObject
        End If
        'Sett delta kunde id
        If response.deltaId > 0 Then
            ' Only a positive id that differs from the stored one is written and saved, so
            ' resending an already linked customer causes no save.
            If response.deltaId <> Customer.Customer.WebshopCustomerId Then
                Customer.Customer.SetWebshopCustomerId(response.deltaId)
                ' The handler is detached so this save does not reach UpdateWebShop through
                ' SharedSaved; Finally re-attaches it even if AcceptChanges throws. Any exception
                ' from the save is discarded, and the service's result is still returned.
                RemoveHandler DRANEVEX.Customer.SharedSaved, AddressOf UpdateWebShop
                Try
                    Customer.Customer.AcceptChanges()
                Catch ex As Exception
                Finally
                    AddHandler DRANEVEX.Customer.SharedSaved, AddressOf UpdateWebShop
                End Try
            End If
        End If
        Return returnObject
    End Function
End Class
''' <summary>
''' One row of the webshopqueue table: object kind, its id, the returnmessage text, the retry time
''' and extra info.
''' </summary>
Public Class WebShopQueue
    Public Sub New(ot As WebShop.ObjectType, id As Integer, message As String, retryTime As Date?, info As String)
        ObjectType = ot
        Me.ID = id
        Me.Message = message
        Me.RetryTime = retryTime
        Me.Info = info
    End Sub
    ''' <summary>
    ''' Reads every queue row into a new list with no filter or ORDER BY, so rows come in whatever
    ''' order the server returns; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function GetWebshopQueue() As List(Of WebShopQueue)
        Dim ret As New List(Of WebShopQueue)
        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As SqlCommand = con.CreateCommand
                ' isnull turns missing returnmessage and info into empty strings so GetString
                ' never meets DBNull; ot and oid must be non-null int columns for GetInt32.
                cmd.CommandText = "Select ot, oid, isnull(returnmessage,''), retrytime, isnull(info,'') from webshopqueue"
                con.Open()
                Using r As SqlDataReader = cmd.ExecuteReader
                    If r.HasRows Then
                        While r.Read
                            ' A NULL retrytime becomes Date.MinValue rather than Nothing, so
                            ' RetryTime holds a date on every row. An ot number with no named
                            ' ObjectType member is kept as that number.
                            ret.Add(New WebShopQueue(CType(r.GetInt32(0), WebShop.ObjectType),
                                                   r.GetInt32(1),
                                                   r.GetString(2),
                                                   If(r.IsDBNull(3), Date.MinValue, r.GetDateTime(3)),
                                                   r.GetString(4)))
                        End While
                    End If
                End Using
            End Using
        End Using
        Return ret
    End Function
    Public Property ObjectType As WebShop.ObjectType
    Public Property ID As Integer
    Public Property Message As String
    Public Property RetryTime As Date?
    Public Property Info As String
End Class
''' <summary>
''' Read-only holder for a header, message body, footer and status code, all set through the
''' constructor.
''' </summary>
Public Class WebshopEmailTemplate
    Private mHeader As String
    Private mMessage As String
    Private mFooter As String
    Private mOperationResult As Integer
    Public Sub New(header As String, message As String, footer As String, operationResult As Integer)
        mHeader = header
        mMessage = message
        mFooter = footer
        mOperationResult = operationResult
    End Sub
    Public ReadOnly Property Header As String
        Get
            Return mHeader
        End Get
    End Property
    Public ReadOnly Property Footer As String
        Get
            Return mFooter
        End Get
    End Property
    Public ReadOnly Property Message As String
        Get
            Return mMessage
        End Get
    End Property
    Public ReadOnly Property OperationResult As Integer
        Get
            Return mOperationResult
        End Get
    End Property
End Class
''' <summary>
''' Read-only snapshot of shop counters, a message and a status code, all fixed at construction.
''' </summary>
Public Class WebShopStatus
    Private mCreditApplicants As Integer
    Private mOnlineCustomers As Integer
    Private mOrders As Integer
    Private mMessage As String
    Private mOperationResult As Integer
    Public Sub New(creditApplicants As Integer, onlineCustomers As Integer, orders As Integer, message As String, operationResult As Integer)
        mCreditApplicants = creditApplicants
        mOnlineCustomers = onlineCustomers
        mOrders = orders
        mMessage = message
        mOperationResult = operationResult
    End Sub
    ''' <summary>
    ''' Declared without an As clause, so the property is typed Object and returns the Integer
    ''' boxed; creditApplicants below is declared the same way.
    ''' </summary>
    Public ReadOnly Property Orders()
        Get
            Return mOrders
        End Get
    End Property
    Public ReadOnly Property creditApplicants()
        Get
            Return mCreditApplicants
        End Get
    End Property
    Public ReadOnly Property Message As String
        Get
            Return mMessage
        End Get
    End Property
    Public ReadOnly Property OperationResult As Integer
        Get
            Return mOperationResult
        End Get
    End Property
End Class
''' <summary>
''' Pairs a shop customer record with a store Customer in memory; its database overrides below do
''' nothing, so the pair itself is never loaded or saved.
''' </summary>
Public Class CreditApplicant
    Inherits ObjectBase
    ''' <summary>
    ''' An empty applicant, as SmartList(Of CreditApplicant) makes one.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Customer is not set here; the Customer property creates an empty one on first read.
    ''' </summary>
    Public Sub New(WebShopCustomer As no.obsatia.webshop.customer)
        Me.WebShopCustomer = WebShopCustomer
    End Sub
    ''' <summary>
    ''' WebShopCustomer starts as a new empty record, so its fields keep their defaults until a
    ''' caller sets them.
    ''' </summary>
    Public Sub New(Customer As Customer)
        mCustomer = Customer
        WebShopCustomer = New no.obsatia.webshop.customer
    End Sub
    <ALTALIOAttribute(PropertyType.NoAutoCreate, "", 150, "Webshopkunde", True)>
    Public Property WebShopCustomer As no.obsatia.webshop.customer
    Private mMatch As CustomerMatchEnum

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Kreditverdig")>
    Public Property CreditApproved As Boolean
        Get
            Return mCreditApproved
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mCreditApproved, value) Then OnPropertyChange("CreditApproved")
        End Set
    End Property
    Private mCreditApproved As Boolean
    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Velkomstmelding")>
    Public Property WelcomeMessage As String
        Get
            Return mWelcomeMessage
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mWelcomeMessage, value) Then OnPropertyChange("WelcomeMessage")
        End Set
    End Property
    Private mWelcomeMessage As String
    Private mCustomer As Customer
    <ALTALIOAttribute(PropertyType.NoAutoCreate, "", 150, "Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            ' Only a Customer created here gets the IdChanged subscription; a Customer passed to
            ' the constructor does not.
            If mCustomer Is Nothing Then
                mCustomer = New Customer
                AddHandler mCustomer.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCustomer
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Match")>
    Public ReadOnly Property Match As CustomerMatchEnum
        Get
            Return mMatch
        End Get
    End Property
    ''' <summary>
    ''' Public setter for the read-only Match property, raising a change notice when ChangeProperty
    ''' returns True.
    ''' </summary>
    Public Sub SetMatch(value As CustomerMatchEnum)
        If ChangeProperty(mMatch, value) Then OnPropertyChange("Match")
    End Sub
    ''' <summary>
    ''' When the linked customer's id changes, the match becomes Custom and the object is flagged
    ''' changed with state Deleted. The empty property name, by the usual property-change
    ''' convention, tells listeners that every property may have changed.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetMatch(CustomerMatchEnum.Custom)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Deleted)
        OnPropertyChange(String.Empty)
    End Sub
    Protected Overrides Sub ClearMe()
    End Sub

    Protected Overrides Sub DeleteMe()
    End Sub

    ''' <summary>
    ''' Always reports that nothing was fetched and leaves the reader as it is.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, filter As String, closeReader As Boolean) As Boolean
        Return False
    End Function

    Protected Overrides Sub InitMe()

    End Sub

    Protected Overrides Sub SaveMe()
    End Sub
End Class
