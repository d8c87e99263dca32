' Represents one row of the SerialNumbers table for an article. Each row has an in link and an out
' link, and each link pairs a record ID with a type code for the kind of line or payment it points
' to. The parent given to the constructor steers the behaviour: when a number is typed in, the
' setter looks for an existing row of the same article whose in or out side is still free and
' adopts it, or else keeps the typed number. It may also queue the row the object held before, so
' that row's link gets released. SaveMe handles that queued row first and then inserts, or updates
' with a RowVersion check. DeleteMe clears only the link that points at the parent and removes the
' row once both links are empty, while fill reads a parent's rows from a shared reader.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClassAttribute("SerialNumber,InName,InDate,OutName,OutDate", "SerialNumber")> _
Public Class SerialNumber
    Inherits PELLANOR.ObjectBase
    Implements IChild
    Implements IDataErrorInfo

#Region " Fields "
    ''' <summary>
    ''' Row this object held before its number was changed, reloaded by ID with one link set to
    ''' zero. SaveMe and DeleteMe call its Delete, and its own DeleteMe then either removes that row
    ''' or saves it without the link.
    ''' </summary>
    Private mSerialNoToDelete As SerialNumber
    Private mOrderLine As OrderLine
    ''' <summary>
    ''' Line or payment this number belongs to. Its type picks the lookup rules in the SerialNumber
    ''' setter, the link DeleteMe clears, the filter fill builds and whether a blank number is
    ''' accepted.
    ''' </summary>
    Private mParent As IObjectBase
    Private mParentID As Integer
    Private mSerialNumber As String
    ''' <summary>
    ''' In link: record ID paired with mInType. Zero means no in link, which the lookups test with
    ''' isnull(InID,0)=0.
    ''' </summary>
    Private mInID As Integer
    Private mInType As SerialNumberInType
    ''' <summary>
    ''' Out link: record ID paired with mOutType. Zero means nothing has gone out, tested with
    ''' isnull(OutID,0)=0.
    ''' </summary>
    Private mOutID As Integer
    Private mOutType As SerialNumberOutType
    ''' <summary>
    ''' Records behind the in and out links, loaded on first use by InDate and OutDate and then
    ''' kept.
    ''' </summary>
    Private mInObject As IObjectBase
    Private mOutObject As IObjectBase
    ''' <summary>
    ''' Built on demand from mArticleID. The setter and FetchMe copy a new article ID into it when
    ''' it already exists, so the two stay in step.
    ''' </summary>
    Private mArticle As Article
    Private mArticleID As Integer
    ''' <summary>
    ''' Current validation text. An empty string means the object is valid.
    ''' </summary>
    Private mError As String
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Blank object, not loaded from the database.
    ''' </summary>
    Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Loads the row with this ID. With ID 0, or when no row matches, it falls back to a fresh
    ''' blank object.
    ''' </summary>
    Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "SerialNumberID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' The parent is stored before Init, so it is already known when Init runs.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        mParent = Parent
        MyBase.init()
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Serienummer
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Serienr")> _
    Property SerialNumber() As String
        Get
            Return mSerialNumber
        End Get
        Set(ByVal value As String)
            ' Nothing becomes an empty string and surrounding spaces are removed, so " AB12 " and
            ' "AB12" count as the same number.
            If value Is Nothing Then value = String.Empty
            value = value.Trim
            ' Single quotes are doubled because the number is written into the lookup filters as a
            ' quoted SQL text literal, e.g. O'1 becomes O''1.
            Dim sqlValue As String = value.Replace("'", "''")
            ' Without a parent the number is accepted as typed, with no database lookup.
            If value <> mSerialNumber Then
                If mParent Is Nothing Then
                    ChangeProperty(mSerialNumber, value)
                    OnPropertyChange("SerialNumber")
                    ValidateMe()
                Else
                    ' In every branch below, a successful FetchMe overwrites this object with the
                    ' found row, ID and number included. The typed value is set directly only when
                    ' nothing matches.
                    If TypeOf (mParent) Is PurchaseOrderLine Then
                        With CType(mParent, PurchaseOrderLine)

                            ' The article comes from the parent line and is copied into any cached
                            ' Article, so Article does not keep showing an earlier article.
                            mArticleID = .Article.ID                                'ArticleID du finner nå har vi nok?
                            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
                            ' A negative receive count means items go back out, so the lookup
                            ' wants a row of this article with no out link yet. When the article's
                            ' SerialNumbers setting is not above 1, the typed value is dropped and
                            ' the number stays as it was.
                            If .RecieveCount < 0 Then       'Her sjekker vi om det er en negativ count, isåfall kan vi kun matche !!!
                                If .Article.SerialNumbers > 1 Then
                                    If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                                        ChangeProperty(mSerialNumber, value)
                                        OnPropertyChange("SerialNumber")
                                        ValidateMe()
                                    End If
                                End If
                            Else       'Ikke sjekke antall her, for matching etc is done on save
                                ' For a normal receipt the lookup wants a row of this article with
                                ' no in link, so the purchase fills the in side of a number
                                ' already recorded going out. If there is none, the typed number
                                ' is taken as new.
                                If .Article.SerialNumbers > 1 Then
                                    If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                                        ChangeProperty(mSerialNumber, value)
                                        OnPropertyChange("SerialNumber")
                                        ValidateMe()
                                    End If
                                End If
                            End If
                        End With
                    ElseIf TypeOf (mParent) Is OrderLine Then

                        ' Sales order line: a negative Count is a return and a positive one a
                        ' sale, and the article's SerialNumbers setting decides how strictly the
                        ' number must match an existing row.
                        With CType(mParent, OrderLine)
                            mArticleID = .Article.ID                                'ArticleID du finner nå har vi nok?
                            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
                            If .Count < 0 Then       'Her sjekker vi om det er en negativ count, isåfall kan vi kun matche !!!
                                Select Case .Article.SerialNumbers
                                    ' On a return with MatchOnReturn the number must already exist
                                    ' without an in link. Otherwise a message is shown and the
                                    ' number is blanked, which then fails ValidateMe for most
                                    ' order types.
                                    Case SerialNumberType.MatchOnReturn
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                                            MsgBox("Ingen solgte av dette serienr!")
                                            If ChangeProperty(mSerialNumber, String.Empty) Then
                                                ValidateMe()
                                                OnPropertyChange("SerialNumber")
                                            End If
                                        End If

                                    Case SerialNumberType.SalesAndPurchase
                                        ' nID keeps this object's current ID when it already has
                                        ' an in link, because a successful lookup overwrites mID.
                                        Dim nID As Integer = 0
                                        If InID > 0 Then nID = mID
                                        ' If no free row exists and this object already holds a
                                        ' row with an out link, that row is reloaded and queued to
                                        ' lose its in link, then this object is cleared before
                                        ' taking the new number. Example: held row 7 with InID 3
                                        ' and OutID 5 gives a queued copy of row 7 with InID 0.
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(InId,0)=0", True) Then
                                            If mOutID > 0 Then
                                                If InID > 0 Then
                                                    mSerialNoToDelete = New SerialNumber(mID)
                                                    mSerialNoToDelete.InID = 0
                                                    mSerialNoToDelete.InType = SerialNumberInType.None
                                                End If
                                                Clear()
                                            End If
                                            ChangeProperty(mSerialNumber, value)
                                            ValidateMe()
                                            OnPropertyChange("SerialNumber")
                                        Else
                                            ' The typed number was found and loaded into this
                                            ' object. The row held before (nID) is queued so that
                                            ' its in link is dropped when this object is saved.
                                            If nID > 0 Then
                                                mSerialNoToDelete = New SerialNumber(nID)
                                                mSerialNoToDelete.InID = 0
                                                mSerialNoToDelete.InType = SerialNumberInType.None
                                            End If
                                        End If
                                    ' Settings without special handling accept the number without
                                    ' a lookup.
                                    Case Else
                                        ChangeProperty(mSerialNumber, value)
                                        ValidateMe()
                                        OnPropertyChange("SerialNumber")
                                End Select
                            Else
                                Select Case .Article.SerialNumbers

                                    ' On a sale with SalesAndPurchase the lookup wants a row of
                                    ' this article still in stock (no out link). nID keeps the
                                    ' current ID when this object already has an out link.
                                    Case SerialNumberType.SalesAndPurchase
                                        Dim nID As Integer = 0
                                        If OutID > 0 Then nID = mID
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                                            If mInID > 0 Then     'This is an edit of serialnumber, and we need to delete the old one before making the new
                                                If mOutID > 0 Then
                                                    mSerialNoToDelete = New SerialNumber(mID)
                                                    mSerialNoToDelete.OutId = 0
                                                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                                                End If
                                                Clear()
                                            End If
                                            ChangeProperty(mSerialNumber, value)
                                            ValidateMe()
                                            OnPropertyChange("SerialNumber")
                                        Else
                                            ' Found: the previously held row is queued to release
                                            ' its out link, so one physical item is not left
                                            ' marked as sold twice.
                                            If nID > 0 Then
                                                mSerialNoToDelete = New SerialNumber(nID)
                                                mSerialNoToDelete.OutId = 0
                                                mSerialNoToDelete.OutType = SerialNumberOutType.None
                                            End If
                                        End If

                                    ' MatchOnSale only sells numbers in stock. When no row without
                                    ' an out link exists, a message is shown, any held row is
                                    ' queued to drop its out link, and the number is blanked.
                                    Case SerialNumberType.MatchOnSale
                                        Dim nID As Integer = 0
                                        If OutID > 0 Then nID = mID
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                                            MsgBox("Ingen på lager med dette serienr!")
                                            If mInID > 0 Then     'This is an edit of serialnumber, and we need to delete the old one before making the new
                                                If mOutID > 0 Then
                                                    mSerialNoToDelete = New SerialNumber(mID)
                                                    mSerialNoToDelete.OutId = 0
                                                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                                                End If
                                                Clear()
                                            End If
                                            If ChangeProperty(mSerialNumber, String.Empty) Then
                                                ValidateMe()
                                                OnPropertyChange("SerialNumber")
                                            End If
                                        Else
                                            If nID > 0 Then
                                                mSerialNoToDelete = New SerialNumber(nID)
                                                mSerialNoToDelete.OutId = 0
                                                mSerialNoToDelete.OutType = SerialNumberOutType.None
                                            End If
                                        End If
                                    ' Other settings accept the number without a lookup.
                                    Case Else
                                        ChangeProperty(mSerialNumber, value)
                                        ValidateMe()
                                        OnPropertyChange("SerialNumber")
                                End Select
                            End If
                        End With
                    ElseIf TypeOf (mParent) Is OrderShipmentLine Then
                        ' Shipment line: same rules as the order-line branch above, with the
                        ' article and its SerialNumbers setting taken from the shipment's order
                        ' line and the sign from the shipment's Count.
                        With CType(mParent, OrderShipmentLine)
                            mArticleID = .OrderLine.Article.ID                                'ArticleID du finner nå har vi nok?
                            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
                            ' Return on a shipment: same MatchOnReturn and SalesAndPurchase
                            ' handling as for a returned order line.
                            If .Count < 0 Then       'Her sjekker vi om det er en negativ count, isåfall kan vi kun matche !!!
                                Select Case .OrderLine.Article.SerialNumbers
                                    Case SerialNumberType.MatchOnReturn
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                                            MsgBox("Ingen solgte av dette serienr!")
                                            If ChangeProperty(mSerialNumber, String.Empty) Then
                                                ValidateMe()
                                                OnPropertyChange("SerialNumber")
                                            End If
                                        End If

                                    Case SerialNumberType.SalesAndPurchase
                                        Dim nID As Integer = 0
                                        If InID > 0 Then nID = mID
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(InId,0)=0", True) Then
                                            If mOutID > 0 Then
                                                If InID > 0 Then
                                                    mSerialNoToDelete = New SerialNumber(mID)
                                                    mSerialNoToDelete.InID = 0
                                                    mSerialNoToDelete.InType = SerialNumberInType.None
                                                End If
                                                Clear()
                                            End If
                                            ChangeProperty(mSerialNumber, value)
                                            ValidateMe()
                                            OnPropertyChange("SerialNumber")
                                        Else
                                            If nID > 0 Then
                                                mSerialNoToDelete = New SerialNumber(nID)
                                                mSerialNoToDelete.InID = 0
                                                mSerialNoToDelete.InType = SerialNumberInType.None
                                            End If
                                        End If
                                    Case Else
                                        ChangeProperty(mSerialNumber, value)
                                        ValidateMe()
                                        OnPropertyChange("SerialNumber")
                                End Select
                            Else
                                ' Positive shipment count: same SalesAndPurchase and MatchOnSale
                                ' handling as for a sale on an order line.
                                Select Case .OrderLine.Article.SerialNumbers
                                    Case SerialNumberType.SalesAndPurchase
                                        Dim nID As Integer = 0
                                        If OutID > 0 Then nID = mID
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                                            If mInID > 0 Then     'This is an edit of serialnumber, and we need to delete the old one before making the new
                                                If mOutID > 0 Then
                                                    mSerialNoToDelete = New SerialNumber(mID)
                                                    mSerialNoToDelete.OutId = 0
                                                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                                                End If
                                                Clear()
                                            End If
                                            ChangeProperty(mSerialNumber, value)
                                            ValidateMe()
                                            OnPropertyChange("SerialNumber")
                                        Else
                                            If nID > 0 Then
                                                mSerialNoToDelete = New SerialNumber(nID)
                                                mSerialNoToDelete.OutId = 0
                                                mSerialNoToDelete.OutType = SerialNumberOutType.None
                                            End If
                                        End If

                                    Case SerialNumberType.MatchOnSale
                                        Dim nID As Integer = 0
                                        If OutID > 0 Then nID = mID
                                        If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                                            MsgBox("Ingen på lager med dette serienr!")
                                            If mInID > 0 Then     'This is an edit of serialnumber, and we need to delete the old one before making the new
                                                If mOutID > 0 Then
                                                    mSerialNoToDelete = New SerialNumber(mID)
                                                    mSerialNoToDelete.OutId = 0
                                                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                                                End If
                                                Clear()
                                            End If
                                            If ChangeProperty(mSerialNumber, String.Empty) Then
                                                ValidateMe()
                                                OnPropertyChange("SerialNumber")
                                            End If
                                        Else
                                            If nID > 0 Then
                                                mSerialNoToDelete = New SerialNumber(nID)
                                                mSerialNoToDelete.OutId = 0
                                                mSerialNoToDelete.OutType = SerialNumberOutType.None
                                            End If
                                        End If
                                    Case Else
                                        ChangeProperty(mSerialNumber, value)
                                        ValidateMe()
                                        OnPropertyChange("SerialNumber")
                                End Select
                            End If
                        End With
                    ElseIf TypeOf (mParent) Is StockOrderLine Then
                        ' Stock count line: no sign test. The lookup always wants a row of this
                        ' article that has not gone out, and nothing is set when SerialNumbers is
                        ' not above 1.
                        With CType(mParent, StockOrderLine)
                            mArticleID = .Article.ID
                            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
                            If .Article.SerialNumbers > 1 Then
                                If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and  isnull(OutID,0)=0", True) Then
                                    ChangeProperty(mSerialNumber, value)
                                    OnPropertyChange("SerialNumber")
                                    ValidateMe()
                                End If
                            End If

                        End With

                    ElseIf TypeOf (mParent) Is StockTransferOrderLine Then
                        ' Transfer line: a positive Count looks for a row with no out link, and
                        ' zero or negative looks for one with no in link.
                        With CType(mParent, StockTransferOrderLine)

                            mArticleID = .Article.ID                                'ArticleID du finner nå har vi nok?
                            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
                            If .Count > 0 Then
                                If .Article.SerialNumbers > 1 Then
                                    If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                                        ChangeProperty(mSerialNumber, value)
                                        OnPropertyChange("SerialNumber")
                                        ValidateMe()
                                    End If
                                End If
                            Else       'Ikke sjekke antall her, for matching etc is done on save
                                If .Article.SerialNumbers > 1 Then
                                    If Not FetchMe(Nothing, "SerialNumber='" & sqlValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                                        ChangeProperty(mSerialNumber, value)
                                        OnPropertyChange("SerialNumber")
                                        ValidateMe()
                                    End If
                                End If
                            End If
                        End With
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' ID of order/Invoice/delivery/..
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Property InID() As Integer
        Get
            Return mInID
        End Get
        Set(ByVal value As Integer)
            ' ChangeProperty reports True only when the stored value really changes, so the change
            ' event is raised only then. The other link setters follow the same pattern.
            If ChangeProperty(mInID, value) Then
                OnPropertyChange("InID")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Type of object the InID points to
    ''' </summary>
    ''' <value>SerialNumberInType</value>
    ''' <returns>SerialNumberInType</returns>
    Property InType() As SerialNumberInType
        Get
            Return mInType
        End Get
        Set(ByVal value As SerialNumberInType)
            If ChangeProperty(mInType, value) Then
                OnPropertyChange("InType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ID of order/Invoice/delivery/..
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Property OutId() As Integer
        Get
            Return mOutID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mOutID, value) Then
                OnPropertyChange("OutId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Type of object the OutId points to
    ''' </summary>
    ''' <value>SerialNumberOutType</value>
    ''' <returns>SerialNumberOutType</returns>
    Property OutType() As SerialNumberOutType
        Get
            Return mOutType
        End Get
        Set(ByVal value As SerialNumberOutType)
            If ChangeProperty(mOutType, value) Then
                OnPropertyChange("OutType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Vare
    ''' </summary>
    ''' <value>Article</value>
    ''' <returns>Article</returns>
    <ALTALIOAttribute(PropertyType.Object, "", 100, "Vare")> _
        ReadOnly Property Article() As Article
        Get
            ' Built from mArticleID on first read. Later article IDs reach it through the setter
            ' and FetchMe.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
            End If
            Return mArticle
        End Get
    End Property

    ''' <summary>
    ''' Navn på utgående type
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Ut navn")> _
        Public ReadOnly Property OutName() As String
        Get
            ' Display label for the out type. An unrecognised out type gives a fixed text, while
            ' InName returns an empty string for an unknown in type.
            Select Case mOutType
                Case SerialNumberOutType.None
                    Return String.Empty
                Case SerialNumberOutType.SalesOrder
                    Return "Ordre"
                Case SerialNumberOutType.StockOrder
                    Return "Telling"
                Case SerialNumberOutType.PurchaseOrder
                    Return "Bestilling"
                Case SerialNumberOutType.StockTransfer
                    Return "Lageroverføring"
                Case Else
                    Return "Ukjent"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Navn på inngående type
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <ALTALIOAttribute(PropertyType.String, "", 100, "Inn navn")> _
        Public ReadOnly Property InName() As String
        Get
            Select Case mInType
                Case SerialNumberInType.None
                    Return String.Empty
                Case SerialNumberInType.PurchaseOrder
                    Return "Bestilling"
                Case SerialNumberInType.SalesOrder
                    Return "Ordre"
                Case SerialNumberInType.StockOrder
                    Return "Telling"
                Case SerialNumberInType.PaymentGift
                    Return "Betaling"
                Case SerialNumberInType.StockTransfer
                    Return "Lageroverføring"
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Dato inn
    ''' </summary>
    ''' <value>Date</value>
    ''' <returns>Date</returns>
    <ALTALIOAttribute(PropertyType.String, "d", 100, "Inn dato")> _
    Public ReadOnly Property InDate() As Date?
        Get
            ' Loads the record behind the in link on first call and keeps it in mInObject. The
            ' date comes from the line itself or from its order, stock order or payment order,
            ' depending on the type. No in link, or a type not listed, gives Nothing.
            Select Case mInType
                Case SerialNumberInType.PurchaseOrder
                    If mInObject Is Nothing Then
                        If mInID > 0 Then
                            mInObject = New PurchaseOrderLine
                            ' The "1=0 or" part of the filter is always false, so only the ID test
                            ' selects the purchase line.
                            DirectCast(mInObject, PurchaseOrderLine).Fetch("1=0 or PurchaseOrderLineID=" & mInID)
                            Return DirectCast(mInObject, PurchaseOrderLine).PurchaseDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mInObject, PurchaseOrderLine).PurchaseDate
                    End If
                Case SerialNumberInType.SalesOrder
                    If mInObject Is Nothing Then
                        If mInID > 0 Then
                            mInObject = New OrderLine(mInID)
                            Return DirectCast(mInObject, OrderLine).Order.OrderDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mInObject, OrderLine).Order.OrderDate
                    End If
                Case SerialNumberInType.StockOrder
                    If mInObject Is Nothing Then
                        If mInID > 0 Then
                            mInObject = New StockOrderLine(mInID)
                            Return DirectCast(mInObject, StockOrderLine).StockOrder.OrderDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mInObject, StockOrderLine).StockOrder.OrderDate
                    End If
                Case SerialNumberInType.PaymentGift
                    If mInObject Is Nothing Then
                        If mInID > 0 Then
                            mInObject = New CashPayment(mInID)
                            Return DirectCast(mInObject, CashPayment).Order.OrderDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mInObject, CashPayment).Order.OrderDate
                    End If
                Case SerialNumberInType.StockTransfer
                    If mInObject Is Nothing Then
                        If mInID > 0 Then
                            mInObject = New StockTransferOrderLine(mInID)
                            Return DirectCast(mInObject, StockTransferOrderLine).TransferDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mInObject, StockTransferOrderLine).TransferDate
                    End If
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Dato ut
    ''' </summary>
    ''' <value>Date</value>
    ''' <returns>Date</returns>
    <ALTALIOAttribute(PropertyType.String, "d", 100, "Ut dato")> _
    Public ReadOnly Property OutDate() As Date?
        Get
            ' Same lazy loading as InDate for the out side. There is no case for a purchase-order
            ' out link, so such rows give Nothing.
            Select Case OutType
                Case SerialNumberOutType.SalesOrder
                    If mOutObject Is Nothing Then
                        If mOutID > 0 Then
                            mOutObject = New OrderLine(mOutID)
                            Return DirectCast(mOutObject, OrderLine).Order.OrderDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mOutObject, OrderLine).Order.OrderDate
                    End If
                Case SerialNumberOutType.StockOrder
                    If mOutObject Is Nothing Then
                        If mOutID > 0 Then
                            mOutObject = New StockOrderLine(mOutID)
                            Return DirectCast(mOutObject, StockOrderLine).StockOrder.OrderDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mOutObject, StockOrderLine).StockOrder.OrderDate
                    End If
                Case SerialNumberOutType.StockTransfer
                    If mOutObject Is Nothing Then
                        If mOutID > 0 Then
                            mOutObject = New StockTransferOrderLine(mOutID)
                            Return DirectCast(mOutObject, StockTransferOrderLine).TransferDate
                        Else
                            Return Nothing
                        End If
                    Else
                        Return DirectCast(mOutObject, StockTransferOrderLine).TransferDate
                    End If
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Ordrelinje ut
    ''' </summary>
    ''' <value>OrderLine</value>
    ''' <returns>OrderLine</returns>
    <ALTALIOAttribute(PropertyType.Object, "", 100, "Ut Ordrelinje")> _
    Public ReadOnly Property OutOrderLine() As OrderLine
        Get
            ' Returns a line only after OutDate has loaded mOutObject. Before that it gives
            ' Nothing even when a sales-order out link exists.
            If mOutType = SerialNumberOutType.SalesOrder And Not mOutObject Is Nothing Then
                Return CType(mOutObject, OrderLine)
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Removing a number from a parent clears only the side of the links that points at that
    ''' parent. The row itself is deleted only when both links end up zero.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If TypeOf (mParent) Is PurchaseOrderLine Then
            If mInType = SerialNumberInType.PurchaseOrder And mParent.ID = mInID Then
                mInType = SerialNumberInType.None
                mInID = 0
            End If

            If mOutType = SerialNumberOutType.PurchaseOrder And mParent.ID = mOutID Then
                OutType = SerialNumberOutType.None
                mOutID = 0
            End If
        ElseIf TypeOf (mParent) Is OrderLine Then
            If mInType = SerialNumberInType.SalesOrder And mParent.ID = mInID Then
                mInID = 0
                mInType = SerialNumberInType.None
            End If
            If mOutType = SerialNumberOutType.SalesOrder And mParent.ID = mOutID Then
                mOutID = 0
                mOutType = SerialNumberOutType.None
            End If
        ElseIf TypeOf (mParent) Is StockOrderLine Then
            If mInType = SerialNumberInType.StockOrder And mParent.ID = mInID Then
                mInID = 0
                mInType = SerialNumberInType.None
            ElseIf mOutID = 0 Then
                mOutID = mParent.ID
                mOutType = SerialNumberOutType.StockOrder
            End If
        ElseIf TypeOf (mParent) Is CashPayment Then
            ' Payment parents can only hold the in side, so only the in link is cleared here.
            If mInType = SerialNumberInType.PaymentGift And mParent.ID = mInID Then
                mInID = 0
                mInType = SerialNumberInType.None
            End If
        ElseIf TypeOf (mParent) Is StockTransferOrderLine Then
            If mInType = SerialNumberInType.StockTransfer And mParent.ID = mInID Then
                mInType = SerialNumberInType.None
                mInID = 0
            End If
            If mOutType = SerialNumberOutType.StockTransfer And mParent.ID = mOutID Then
                OutType = SerialNumberOutType.None
                mOutID = 0
            End If
        End If
        ' With no links left the row is removed, followed by any queued row. Otherwise SaveMe
        ' writes the remaining link and handles the queued row itself.
        If mOutID = 0 AndAlso mInID = 0 Then
            DeleteFromBase()
            If Not mSerialNoToDelete Is Nothing Then mSerialNoToDelete.Delete()
        Else
            SaveMe()    'We need to update the object
        End If
    End Sub
    ''' <summary>
    ''' Deletes by ID with a parameter. SQL error 547 becomes a warning that names the number and
    ''' the table taken from the error message. The connection is closed in Finally whether or not
    ''' the delete succeeds.
    ''' </summary>
    Private Sub DeleteFromBase()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("SerialNumberID", mID)
        Cmd.CommandText = "delete from SerialNumbers where SerialNumberID=@SerialNumberID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then 'Foreign key violated
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mSerialNumber, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' With no reader, it builds the select with Filter pasted after WHERE as raw SQL, and opens a
    ''' reader that closes the connection when the reader closes. With a reader from fill, it reads
    ''' that reader's next row, so the caller's query must return these same eight columns in this
    ''' order.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select SerialNumberID, SerialNumber, InID, InType, OutID, OutType, ArticleID, RowVersion from SerialNumbers"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Returns True after loading one row. Returns False, with the reader closed, when no row
        ' is left.
        If SqlReader.Read Then
            ' Columns are read by position in the select order. IsNull substitutes the given
            ' default for a database null.
            mID = SqlReader(0)
            mSerialNumber = IsNull(SqlReader(1), String.Empty)
            mInID = IsNull(SqlReader(2), 0)
            mInType = IsNull(SqlReader(3), SerialNumberInType.None)
            mOutID = IsNull(SqlReader(4), 0)
            mOutType = IsNull(SqlReader(5), SerialNumberOutType.None)
            mArticleID = IsNull(SqlReader(6), 0)
            mRowVersion = SqlReader(7)
            ' CloseReader False leaves the reader open, so fill can be called again for the next
            ' row.
            If CloseReader Then SqlReader.Close()
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
            ' A freshly loaded row counts as unchanged and original. It is then validated, and
            ' listeners are told that the ID and all properties changed.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Original)
            ValidateMe()

            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the key column name. The blank number is validated, so a new object starts invalid
    ''' except where ValidateMe allows a blank.
    ''' </summary>
    Protected Overrides Sub InitMe()
        msqlID = "SerialNumberID"
        mSerialNumber = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Blanks the number and both links. The ID, article, parent and queued row are left as they
    ''' are.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mSerialNumber = String.Empty
        mInID = 0
        mInType = SerialNumberInType.None
        mOutID = 0
        mOutType = SerialNumberOutType.None
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Only a valid object is written, otherwise a warning carrying mError is thrown. The queued
    ''' old row is handled first, then mID 0 means insert and any other ID means update.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If Not mSerialNoToDelete Is Nothing Then
                mSerialNoToDelete.Delete()
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("SerialNumber", mSerialNumber)
            Cmd.Parameters.AddWithValue("InID", mInID)
            Cmd.Parameters.AddWithValue("InType", mInType)
            Cmd.Parameters.AddWithValue("OutID", mOutID)
            Cmd.Parameters.AddWithValue("OutType", mOutType)
            Cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))

            If mID = 0 Then
                ' OUTPUT returns the new ID and RowVersion in one round trip, so the object can be
                ' updated later without reloading.
                Cmd.CommandText = "Insert into SerialNumbers (SerialNumber, InID, InType, OutID, OutType, ArticleID) output inserted.SerialNumberID, inserted.RowVersion values (@SerialNumber, @InID, @InType, @OutID, @OutType, @ArticleID)"
                Using r As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    r.Read()
                    ChangeProperty(mID, r.GetInt32(0))
                    mRowVersion = r.GetValue(1)
                End Using
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("SerialNumberID", mID)
                Cmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' The RowVersion condition makes the update hit zero rows when someone else
                ' changed or removed the row since it was loaded.
                Cmd.CommandText = "Update SerialNumbers set SerialNumber=@SerialNumber, InID=@InID, InType=@InType, OutID=@OutID, OutType=@OutType, ArticleID=@ArticleID where SerialNumberID=@SerialNumberID and RowVersion=@RowVersion"
                If Cmd.ExecuteNonQuery = 0 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                End If
                ' Rereads the new RowVersion, so the next save of this object passes the
                ' concurrency check.
                Cmd.CommandText = "Select RowVersion from SerialNumbers where SerialNumberID=@SerialNumberID"
                mRowVersion = Cmd.ExecuteScalar

            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Serienr er ikke gyldig" & vbCr & vbLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' The only rule is a non-blank number. With an OrderLine parent a blank is an error for Cash
    ''' orders, and for Credit orders with no template (ID 0) or a template that can be invoiced.
    ''' None and Webshop orders allow it, and any other parent, or none, never does.
    ''' </summary>
    Public Sub ValidateMe()
        Dim Feil As String = String.Empty
        If mSerialNumber = String.Empty Then
            If TypeOf (mParent) Is OrderLine Then
                With CType(mParent, OrderLine)
                    Select Case .Order.OrderType
                        Case OrderType.None
                        Case OrderType.Cash
                            Feil &= "Serienr kan ikke være blankt"
                        Case OrderType.Credit
                            If .Order.OrderTemplate.ID = 0 OrElse .Order.OrderTemplate.CanBeInvoiced Then
                                Feil &= "Serienr kan ikke være blankt"
                            End If
                        Case OrderType.Webshop
                    End Select
                End With
            Else
                Feil &= "Serienr kan ikke være blankt"

            End If
        End If

        ' The Error change event fires only when the text actually changes.
        If Feil <> mError Then
            mError = Feil
            OnPropertyChange("Error")
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    ''' <summary>
    ''' Builds a filter from the parent type and reads the next matching row from the shared reader.
    ''' Example: an OrderLine with ID 42 gives "(OutType=1 and OutID=42) or (InType=2 and InID=42)".
    ''' Other parent types return False.
    ''' </summary>
    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill

        If TypeOf (Parent) Is OrderLine Then
            Return FetchMe(Reader, "(OutType=1 and OutID=" & Parent.ID & ") or (InType=2 and InID=" & Parent.ID & ")", False)
        ElseIf TypeOf (Parent) Is PurchaseOrderLine Then
            Return FetchMe(Reader, "(OutType=3 and OutID=" & Parent.ID & ") or (InType=1 and InID=" & Parent.ID & ")", False)
        ElseIf TypeOf (Parent) Is StockOrderLine Then
            ' A stock count line without an article loads nothing. When LocationID is above 0 the
            ' subqueries match lines at that location, otherwise lines with a null location.
            If CType(Parent, StockOrderLine).Article.ID > 0 Then
                Dim l As Integer = CType(Parent, StockOrderLine).LocationID
                If l > 0 Then
                    ' Selects this article's rows whose in link is a purchase order line (InType
                    ' 1, 3 or 5), or an order line (InType 2) on orders passing the ordertype and
                    ' invoice tests. They must also have either OutID 0 or an out link to an order
                    ' line on an order with ordertype 0, or ordertype 2 without an invoice number.
                    Return FetchMe(Reader, "ArticleID=" & CType(Parent, StockOrderLine).Article.ID & " and ((intype in (1,3,5) and InID in (select purchaseorderlineid from purchaseorderlines where articleid=" & CType(Parent, StockOrderLine).Article.ID & " and locationid=" & CType(Parent, StockOrderLine).LocationID & ")) or (intype=2 and InID in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & CType(Parent, StockOrderLine).Article.ID & " and (ordertype=1 or (ordertype=2 and invoiceno>0) or ordertype=3) and orderlines.locationid=" & CType(Parent, StockOrderLine).LocationID & "))) and (OutID=0 or (OutType=1 and OutID in (select OrderlineID from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & CType(Parent, StockOrderLine).Article.ID & " and (ordertype=0 or (ordertype=2 and (InvoiceNo is null or InvoiceNo=0))))))", False)
                Else
                    Return FetchMe(Reader, "ArticleID=" & CType(Parent, StockOrderLine).Article.ID & " and ((intype in (1,3,5) and InID in (select purchaseorderlineid from purchaseorderlines where articleid=" & CType(Parent, StockOrderLine).Article.ID & " and locationid is null)) or (intype=2 and InID in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & CType(Parent, StockOrderLine).Article.ID & " and (ordertype=1 or (ordertype=2 and invoiceno>0) or ordertype=3) and orderlines.locationid is null))) and (OutID=0 or (OutType=1 and OutID in (select OrderlineID from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & CType(Parent, StockOrderLine).Article.ID & " and (ordertype=0 or (ordertype=2 and (InvoiceNo is null or InvoiceNo=0))))))", False)
                End If
            Else
                Return False
            End If
        ElseIf TypeOf (Parent) Is StockChangeLine Then
            ' A stock change line is matched against several out and in type codes at once.
            Return FetchMe(Reader, "(OutType in (2,3,4) and OutID=" & Parent.ID & ") or (InType in (1,3,5) and InID=" & Parent.ID & ")", False)
        ElseIf TypeOf (Parent) Is StockTransferOrderLine Then
            ' A transfer line matches rows that went out through it (OutType 4) or came in through
            ' it (InType 5).
            Return FetchMe(Reader, "(OutType=4 and OutID=" & Parent.ID & ") or (InType=5 and InID=" & Parent.ID & ")", False)
        Else
            Return False
        End If
    End Function

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Lookups for a single column always return an empty string, so the only error text is the
    ''' object-wide Error.
    ''' </summary>
    Default ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns the number itself, so a list of these objects shows the numbers.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mSerialNumber
    End Function

    ''' <summary>
    ''' Turns this object into an unsaved copy without links, then assigns the old number again
    ''' through the setter, so the parent's lookup rules run as for a new entry. mSerialNumber is
    ''' blanked first because the setter ignores a value equal to the current one.
    ''' </summary>
    Public Overrides Sub MakeCopy()
        mInID = 0
        mInType = SerialNumberInType.None
        mOutID = 0
        mOutType = SerialNumberOutType.None
        mInObject = Nothing
        mObjectState = IObjectBase.ObjectStateEnum.Deleted
        mOrderLine = Nothing
        mOutObject = Nothing
        mID = 0
        Dim SerialNumber As String = mSerialNumber
        mSerialNumber = String.Empty
        Me.SerialNumber = SerialNumber
    End Sub
#End Region
End Class
