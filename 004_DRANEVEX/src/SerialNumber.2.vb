' Holds one serial number of an article and tracks the document line that brought it in
' (InID/InType) and the one that took it out (OutID/OutType), backed by the SerialNumbers table.
' Setting lv while a parent line is attached searches for an existing row with the same serial
' number and article whose in or out side is still free. If one is found, this object loads that
' row instead of storing the typed text. When switching rows leaves an earlier row with a stale
' link, that row is held in mSerialNoToDelete with the link cleared, and SaveMe or DeleteMe then
' passes it to Delete. fill walks a shared reader of rows linked to a parent, and ValidateMe sets
' the IsValid flag that SaveMe requires.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient
<PELLANOR.ALTALIOClassAttribute("SerialNumber,InName,InDate,OutName,OutDate", "SerialNumber")>
Public Class SerialNumber
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild, IDataErrorInfo

  ''' <summary>
  ''' Another row, loaded by its own ID, whose In or Out link has been reset in memory by the lv
  ''' setter. SaveMe and DeleteMe pass it to Delete; it stays Nothing until lv switches rows.
  ''' </summary>
  Private mSerialNoToDelete As SerialNumber
  Private mOrderLine As OrderLine
  ''' <summary>
  ''' Owning document line. Its runtime type picks the branch in lv, DeleteMe and ValidateMe. It is
  ''' Nothing when the object is built by the first two constructors or loaded through fill.
  ''' </summary>
  Private mParent As PELLANOR.IObjectBase
  Private mParentID As Integer
  Private mSerialNumber As String
  ''' <summary>
  ''' The In and Out pairs below each hold a line ID and the kind of document that line belongs to;
  ''' zero and None mean no link on that side.
  ''' </summary>
  Private mInID As Integer
  Private mInType As SerialNumberInType
  Private mOutID As Integer
  Private mOutType As SerialNumberOutType
  ''' <summary>
  ''' Line objects loaded lazily by InDate and OutDate, then kept until MakeCopy clears them.
  ''' </summary>
  Private mInObject As PELLANOR.IObjectBase
  Private mOutObject As PELLANOR.IObjectBase
  ''' <summary>
  ''' mArticleID is the value that gets saved. mArticle is created on first read of Article, and
  ''' every later change of mArticleID is pushed into it so the two stay in step.
  ''' </summary>
  Private mArticle As Article
  Private mArticleID As Integer

  Public Sub New()
    MyBase.New()
    MyBase.Init()
  End Sub

  ''' <summary>
  ''' A nonzero ID loads that row. If the ID is 0 or no row matches, the constructor falls through
  ''' to Init and the object starts blank.
  ''' </summary>
  Public Sub New(ByVal ID As Integer)
    MyBase.New()
    If ID <> 0 Then
      If FetchMe(Nothing, "SerialNumberID=" & ID, True) Then Exit Sub
    End If
    MyBase.Init()
  End Sub

  ''' <summary>
  ''' mParent is assigned before Init, so every validation from then on applies the parent-specific
  ''' blank-number rules.
  ''' </summary>
  Public Sub New(ByVal Parent As PELLANOR.ObjectBase)
    MyBase.New()
    mParent = Parent
    MyBase.Init()
  End Sub

  ''' <summary>
  ''' The setter treats the value as an entered serial number. With a parent attached, it first
  ''' looks for a row to take over, chosen by the parent type, the sign of its count and the
  ''' article's SerialNumbers setting. A row found by FetchMe overwrites every loaded field, so the
  ''' stored text comes from the database. Only when no row is found is the trimmed value stored
  ''' through ChangeProperty. Any parent type not tested below leaves the value unchanged.
  ''' </summary>
  <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Serienr")>
  Public Property lv As String
    Get
      Return mSerialNumber
    End Get
    Set(Value As String)
      If Value Is Nothing Then
        Value = String.Empty
      End If
      ' Value is trimmed before the comparison, so " X12 " matches an existing "X12" and changes
      ' nothing. Quotes are doubled only in the copy embedded in SQL literals: "AB'1" becomes
      ' 'AB''1' in the filter, while Value itself keeps the single quote.
      Value = Value.Trim
      Dim myFilterValue As String = Value.Replace("'", "''")
      If Value <> mSerialNumber Then

        ' Without a parent there is nothing to match against, so the value is simply stored and
        ' validated.
        If mParent Is Nothing Then
          ChangeProperty(mSerialNumber, Value)
          OnPropertyChange("SerialNumber")
          ValidateMe()
          Exit Property
        End If
        ' mArticleID is refreshed from the parent's article on every set, so the lookup and a
        ' later save use the parent's current article.
        If TypeOf mParent Is PurchaseOrderLine Then
          With DirectCast(mParent, PurchaseOrderLine)
            mArticleID = .Article.ID
            If mArticle IsNot Nothing Then
              mArticle.ID = mArticleID
            End If
            ' A negative receive count searches for a row whose Out side is free; otherwise the
            ' search targets a free In side. When the SerialNumbers setting converts to 1 or less,
            ' neither a lookup nor a store happens.
            If .RecieveCount < 0 Then
              If CInt(.Article.SerialNumbers) > 1 Then
                If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                  ChangeProperty(mSerialNumber, Value)
                  OnPropertyChange("SerialNumber")
                  ValidateMe()
                  Exit Property
                End If
              End If
            Else
              If CInt(.Article.SerialNumbers) > 1 Then
                If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                  ChangeProperty(mSerialNumber, Value)
                  OnPropertyChange("SerialNumber")
                  ValidateMe()
                  Exit Property
                End If
              End If
            End If
          End With
        ElseIf TypeOf mParent Is OrderLine Then
          With DirectCast(mParent, OrderLine)
            mArticleID = .Article.ID
            If mArticle IsNot Nothing Then
              mArticle.ID = mArticleID
            End If
            ' A negative count takes the return path, which looks for rows with a free In side. A
            ' zero or positive count takes the sale path, which looks for rows with a free Out
            ' side.
            If .Count < 0 Then
              Dim myInID As Integer
              Select Case .Article.SerialNumbers
                ' The number must match an existing row whose In side is free. Otherwise the user
                ' is told, and the serial number is blanked, which ValidateMe may then flag as an
                ' error.
                Case SerialNumberType.MatchOnReturn
                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                    MsgBox("Ingen solgte av dette serienr!")
                    If ChangeProperty(mSerialNumber, String.Empty) Then
                      ValidateMe()
                      OnPropertyChange("SerialNumber")
                    End If
                  End If
                  Exit Property
                Case SerialNumberType.SalesAndPurchase
                  ' myInID keeps this object's own row ID when that row already has an In link, so
                  ' the row can be released if another row is loaded over it.
                  myInID = 0
                  If InID > 0 Then
                    myInID = mID
                  End If
                  ' No free row is found. If this object currently holds a row with an Out link,
                  ' that row is queued with its In link cleared (only when it had one), and Clear
                  ' resets the fields before the new text is stored.
                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(InId,0)=0", True) Then
                    If mOutID > 0 Then
                      If InID > 0 Then
                        mSerialNoToDelete = New SerialNumber(mID)
                        mSerialNoToDelete.InID = 0
                        mSerialNoToDelete.InType = SerialNumberInType.None
                      End If
                      Clear()
                    End If
                    ChangeProperty(mSerialNumber, Value)
                    ValidateMe()
                    OnPropertyChange("SerialNumber")
                    Exit Property
                  End If
                  ' A different row was loaded. The previously held row, if it had an In link, is
                  ' queued so its In link is cleared when this object is saved.
                  If myInID > 0 Then
                    mSerialNoToDelete = New SerialNumber(myInID)
                    mSerialNoToDelete.InID = 0
                    mSerialNoToDelete.InType = SerialNumberInType.None
                  End If
                  Exit Property
              End Select
              ' Reached for SerialNumbers values with no case above; the text is stored without
              ' any lookup.
              ChangeProperty(mSerialNumber, Value)
              ValidateMe()
              OnPropertyChange("SerialNumber")
              Exit Property
            Else
              Select Case .Article.SerialNumbers
                ' This mirrors the SalesAndPurchase return path, with In and Out swapped: the
                ' search targets a free Out side, and the previous row's Out link is the one
                ' released.
                Case SerialNumberType.SalesAndPurchase
                  Dim myOutID As Integer = 0
                  If OutId > 0 Then
                    myOutID = mID
                  End If
                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                    If mInID > 0 Then
                      If mOutID > 0 Then
                        mSerialNoToDelete = New SerialNumber(mID)
                        mSerialNoToDelete.OutId = 0
                        mSerialNoToDelete.OutType = SerialNumberOutType.None
                      End If
                      Clear()
                    End If
                    ChangeProperty(mSerialNumber, Value)
                    ValidateMe()
                    OnPropertyChange("SerialNumber")
                    Exit Property
                  End If
                  ' If a row was found but the previous row had no Out link, nothing is queued and
                  ' the setter ends after the Select.
                  If myOutID > 0 Then
                    mSerialNoToDelete = New SerialNumber(myOutID)
                    mSerialNoToDelete.OutId = 0
                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                    Exit Property
                  End If
                ' The number must match a row whose Out side is free; otherwise the user is told
                ' and the serial number is blanked. A row held before is released the same way as
                ' in SalesAndPurchase.
                Case SerialNumberType.MatchOnSale
                  Dim myOutID As Integer = 0
                  If OutId > 0 Then
                    myOutID = mID
                  End If
                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                    MsgBox("Ingen på lager med dette serienr!")
                    If mInID > 0 Then
                      If mOutID > 0 Then
                        mSerialNoToDelete = New SerialNumber(mID)
                        mSerialNoToDelete.OutId = 0
                        mSerialNoToDelete.OutType = SerialNumberOutType.None
                      End If
                      Clear()
                    End If
                    ' If the serial number was already blank, ChangeProperty reports no change,
                    ' and validation and notification are skipped.
                    If Not ChangeProperty(mSerialNumber, String.Empty) Then
                      Exit Property
                    Else
                      ValidateMe()
                      OnPropertyChange("SerialNumber")
                      Exit Property
                    End If

                  End If
                  If myOutID > 0 Then
                    mSerialNoToDelete = New SerialNumber(myOutID)
                    mSerialNoToDelete.OutId = 0
                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                    Exit Property
                  End If
                Case Else
                  ChangeProperty(mSerialNumber, Value)
                  ValidateMe()
                  OnPropertyChange("SerialNumber")
              End Select
            End If
          End With
        ElseIf TypeOf mParent Is OrderShipmentLine Then
          ' This follows the OrderLine logic, but the article comes from the shipment's order line
          ' and the sign comes from the shipment's own count.
          With DirectCast(mParent, OrderShipmentLine)
            mArticleID = .OrderLine.Article.ID
            If mArticle IsNot Nothing Then
              mArticle.ID = mArticleID
            End If
            If .Count < 0 Then
              Select Case .OrderLine.Article.SerialNumbers
                Case SerialNumberType.MatchOnReturn
                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                    MsgBox("Ingen solgte av dette serienr!")
                    If ChangeProperty(mSerialNumber, String.Empty) Then
                      ValidateMe()
                      OnPropertyChange("SerialNumber")
                    End If
                  End If
                  Exit Property
                Case SerialNumberType.SalesAndPurchase
                  Dim myInID As Integer
                  myInID = 0
                  If InID > 0 Then
                    myInID = mID
                  End If
                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(InId,0)=0", True) Then
                    If mOutID > 0 Then
                      If InID > 0 Then
                        mSerialNoToDelete = New SerialNumber(mID)
                        mSerialNoToDelete.InID = 0
                        mSerialNoToDelete.InType = SerialNumberInType.None
                      End If
                      Clear()
                    End If
                    ChangeProperty(mSerialNumber, Value)
                    ValidateMe()
                    OnPropertyChange("SerialNumber")
                    Exit Property
                  End If

                  If myInID > 0 Then
                    mSerialNoToDelete = New SerialNumber(myInID)
                    mSerialNoToDelete.InID = 0
                    mSerialNoToDelete.InType = SerialNumberInType.None
                  End If
                  Exit Property
              End Select
              ChangeProperty(mSerialNumber, Value)
              ValidateMe()
              OnPropertyChange("SerialNumber")
              Exit Property
            Else
              Select Case .OrderLine.Article.SerialNumbers
                Case SerialNumberType.SalesAndPurchase
                  Dim myOutID As Integer = 0
                  If OutId > 0 Then
                    myOutID = mID
                  End If

                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                    If mInID > 0 Then
                      If mOutID > 0 Then
                        mSerialNoToDelete = New SerialNumber(mID)
                        mSerialNoToDelete.OutId = 0
                        mSerialNoToDelete.OutType = SerialNumberOutType.None
                      End If
                      Clear()
                    End If
                    ChangeProperty(mSerialNumber, Value)
                    ValidateMe()
                    OnPropertyChange("SerialNumber")
                    Exit Property
                  End If
                  If myOutID > 0 Then
                    mSerialNoToDelete = New SerialNumber(myOutID)
                    mSerialNoToDelete.OutId = 0
                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                    Exit Property
                  End If
                Case SerialNumberType.MatchOnSale
                  Dim myOutID As Integer = 0
                  If OutId > 0 Then
                    myOutID = mID
                  End If

                  If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                    MsgBox("Ingen på lager med dette serienr!")
                    If mInID > 0 Then
                      If mOutID > 0 Then
                        mSerialNoToDelete = New SerialNumber(mID)
                        mSerialNoToDelete.OutId = 0
                        mSerialNoToDelete.OutType = SerialNumberOutType.None
                      End If
                      Clear()
                    End If
                    If Not ChangeProperty(mSerialNumber, String.Empty) Then
                      Exit Property
                    Else
                      ValidateMe()
                      OnPropertyChange("SerialNumber")
                      Exit Property
                    End If

                  End If
                  If myOutID > 0 Then
                    mSerialNoToDelete = New SerialNumber(myOutID)
                    mSerialNoToDelete.OutId = 0
                    mSerialNoToDelete.OutType = SerialNumberOutType.None
                    Exit Property
                  End If
                Case Else
                  ChangeProperty(mSerialNumber, Value)
                  ValidateMe()
                  OnPropertyChange("SerialNumber")
              End Select
            End If
          End With

        ElseIf TypeOf mParent Is StockOrderLine Then
          With DirectCast(mParent, StockOrderLine)
            mArticleID = .Article.ID
            If mArticle IsNot Nothing Then
              mArticle.ID = mArticleID
            End If
            ' A stock order line always searches for a free Out side, whatever the sign of its
            ' count.
            If CInt(.Article.SerialNumbers) > 1 Then
              If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and  isnull(OutID,0)=0", True) Then
                ChangeProperty(mSerialNumber, Value)
                OnPropertyChange("SerialNumber")
                ValidateMe()
                Exit Property
              End If
            End If
          End With
        ElseIf TypeOf mParent Is StockTransferOrderLine Then
          With DirectCast(mParent, StockTransferOrderLine)
            mArticleID = .Article.ID
            If mArticle IsNot Nothing Then
              mArticle.ID = mArticleID
            End If
            ' A positive transfer count searches for a free Out side; zero or negative searches
            ' for a free In side.
            If .Count > 0 Then
              If CInt(.Article.SerialNumbers) > 1 Then
                If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(OutID,0)=0", True) Then
                  ChangeProperty(mSerialNumber, Value)
                  OnPropertyChange("SerialNumber")
                  ValidateMe()
                  Exit Property
                End If
              End If
            Else
              If CInt(.Article.SerialNumbers) > 1 Then
                If Not FetchMe(Nothing, "SerialNumber='" & myFilterValue & "' and ArticleID=" & mArticleID & "and isnull(InID,0)=0", True) Then
                  ChangeProperty(mSerialNumber, Value)
                  OnPropertyChange("SerialNumber")
                  ValidateMe()
                End If
              End If
            End If
          End With


        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' The In and Out setters raise a notification only when ChangeProperty reports that the value
  ''' differed.
  ''' </summary>
  Public Property InID As Integer
    Get
      Return mInID
    End Get
    Set(Value As Integer)
      If ChangeProperty(mInID, Value) Then OnPropertyChange("InID")
    End Set
  End Property

  Public Property InType As SerialNumberInType
    Get
      Return mInType
    End Get
    Set(Value As SerialNumberInType)
      If ChangeProperty(mInType, Value) Then OnPropertyChange("InType")
    End Set
  End Property

  Public Property OutId As Integer
    Get
      Return mOutID
    End Get
    Set(Value As Integer)
      If ChangeProperty(mOutID, Value) Then OnPropertyChange("OutId")
    End Set
  End Property

  Public Property OutType As SerialNumberOutType
    Get
      Return mOutType
    End Get
    Set(Value As SerialNumberOutType)
      If ChangeProperty(mOutType, Value) Then OnPropertyChange("OutType")
    End Set
  End Property

  <ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 100, "Vare")>
  Public ReadOnly Property Article As Article
    Get
      If mArticle Is Nothing Then
        mArticle = New Article(mArticleID)
      End If
      Return mArticle
    End Get
  End Property

  ''' <summary>
  ''' Label for the Out document type. None gives an empty string and any unlisted value gives
  ''' "Ukjent", whereas InName returns an empty string for unlisted values.
  ''' </summary>
  <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Ut navn")>
  Public ReadOnly Property OutName As String
    Get
      Select Case mOutType
        Case SerialNumberOutType.None
          Return String.Empty
        Case SerialNumberOutType.SalesOrder
          Return ("Ordre")
        Case SerialNumberOutType.StockOrder
          Return ("Telling")
        Case SerialNumberOutType.PurchaseOrder
          Return ("Bestilling")
        Case SerialNumberOutType.StockTransfer
          Return ("Lageroverføring")
        Case Else
          Return ("Ukjent")
      End Select
    End Get
  End Property

  <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Inn navn")>
  Public ReadOnly Property InName As String
    Get
      Select Case mInType
        Case SerialNumberInType.None
          Return String.Empty
        Case SerialNumberInType.PurchaseOrder
          Return ("Bestilling")
        Case SerialNumberInType.SalesOrder
          Return ("Ordre")
        Case SerialNumberInType.StockOrder
          Return ("Telling")
        Case SerialNumberInType.PaymentGift
          Return ("Betaling")
        Case SerialNumberInType.StockTransfer
          Return ("Lageroverføring")
        Case Else
          Return String.Empty
      End Select
    End Get
  End Property

  ''' <summary>
  ''' The date is read from the linked In document, and the line is loaded once by InID into
  ''' mInObject. A zero InID or an unlisted type gives Nothing. The cache is not reset when InID or
  ''' InType change later; only MakeCopy clears it.
  ''' </summary>
  <ALTALIOAttribute(PELLANOR.PropertyType.String, "d", 100, "Inn dato")>
  Public ReadOnly Property InDate As Date?
    Get
      Select Case mInType
        Case SerialNumberInType.PurchaseOrder
          If mInObject Is Nothing Then
            If mInID > 0 Then
              mInObject = New PurchaseOrderLine
              ' The row is located by PurchaseOrderLineID; the "1=0 or" term cannot match any row
              ' on its own.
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

  <ALTALIOAttribute(PELLANOR.PropertyType.String, "d", 100, "Ut dato")>
  Public ReadOnly Property OutDate As Date?
    Get
      ' This works like InDate on the Out side. There is no PurchaseOrder case here, so an Out
      ' link of that type gives Nothing.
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

  <ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 100, "Ut Ordrelinje")>
  Public ReadOnly Property OutOrderLine As OrderLine
    Get
      ' Only mOutObject as OutDate cached it is returned. Until OutDate has run for a SalesOrder
      ' link, the result is Nothing even when OutID is set.
      If mOutType = SerialNumberOutType.SalesOrder And mOutObject IsNot Nothing Then
        Return mOutObject
      Else
        Return Nothing
      End If

    End Get
  End Property

  ''' <summary>
  ''' Only the link that points at the current parent is removed, matched by both type and parent
  ''' ID. Example: InType SalesOrder, InID 7, OutType SalesOrder, OutID 9, with OrderLine parent 9:
  ''' the Out side is cleared, InID 7 remains, and the row is saved rather than deleted.
  ''' </summary>
  Protected Overrides Sub DeleteMe()

    If TypeOf mParent Is PurchaseOrderLine Then
      If mInType = SerialNumberInType.PurchaseOrder AndAlso mParent.ID = mInID Then
        mInType = SerialNumberInType.None
        mInID = 0
      End If
      If mOutType = SerialNumberOutType.PurchaseOrder AndAlso mParent.ID = mOutID Then
        OutType = SerialNumberOutType.None
        mOutID = 0
      End If
    ElseIf TypeOf mParent Is OrderLine Then
      If mInType = SerialNumberInType.SalesOrder AndAlso mParent.ID = mInID Then
        mInID = 0
        mInType = SerialNumberInType.None
      End If
      If mOutType = SerialNumberOutType.SalesOrder AndAlso mParent.ID = mOutID Then
        mOutID = 0
        mOutType = SerialNumberOutType.None
      End If
    ElseIf TypeOf mParent Is StockOrderLine Then
      If mInType = SerialNumberInType.StockOrder AndAlso mParent.ID = mInID Then
        mInID = 0
        mInType = SerialNumberInType.None
      Else
        If mOutID = 0 Then
          mOutID = mParent.ID
          mOutType = SerialNumberOutType.StockOrder
        End If
      End If
    ElseIf TypeOf mParent Is CashPayment Then
      If mInType = SerialNumberInType.PaymentGift AndAlso mParent.ID = mInID Then
        mInID = 0
        mInType = SerialNumberInType.None
      End If

    ElseIf TypeOf mParent Is StockTransferOrderLine Then
      If mInType = SerialNumberInType.StockTransfer AndAlso mParent.ID = mInID Then
        mInType = SerialNumberInType.None
        mInID = 0
      End If
      If mOutType = SerialNumberOutType.StockTransfer AndAlso mParent.ID = mOutID Then
        OutType = SerialNumberOutType.None
        mOutID = 0
      End If
    End If
    ' The row is deleted only when neither side is linked; the queued row is deleted after it.
    ' Otherwise the remaining link is saved.
    If mOutID = 0 AndAlso mInID = 0 Then
      DeleteFromBase()
      If mSerialNoToDelete IsNot Nothing Then
        mSerialNoToDelete.Delete()
      End If
    Else
      SaveMe()
    End If
  End Sub

  ''' <summary>
  ''' The connection is opened only if closed, and it is closed in Finally on every path. SQL Server
  ''' error 547, a constraint conflict, becomes a WarningException naming the serial number and the
  ''' table taken from the error text. Any other error is rethrown.
  ''' </summary>
  Private Sub DeleteFromBase()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim sqlcmd As SqlCommand = SqlCon.CreateCommand
    sqlcmd.Parameters.AddWithValue("SerialNumberID", mID)
    sqlcmd.CommandText = "delete from SerialNumbers where SerialNumberID=@SerialNumberID"
    Try
      sqlcmd.ExecuteNonQuery()
    Catch ex As SqlException
      If ex.Number = 547 Then Throw (New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mSerialNumber, Database.GetTableNameFromError(ex.Message))))
      Throw
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' With no reader passed in, the method runs its own query over the table, filtered when Filter
  ''' is not empty; closing that reader also closes the connection. With a reader passed in, it just
  ''' advances to the next row, which is how fill reads several rows one object at a time.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim sqlcmd As SqlClient.SqlCommand = SqlCon.CreateCommand
      sqlcmd.CommandText = "Select SerialNumberID, SerialNumber, InID, InType, OutID, OutType, ArticleID, RowVersion from SerialNumbers"
      If Filter <> "" Then sqlcmd.CommandText &= " where " & Filter
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    ' The column indexes follow the SELECT order above, so the two must be changed together.
    If SqlReader.Read Then
      mID = SqlReader(0)
      mSerialNumber = IsNull(SqlReader(1), String.Empty)
      mInID = IsNull(SqlReader(2), 0)
      mInType = IsNull(SqlReader(3), SerialNumberInType.None)
      mOutID = IsNull(SqlReader(4), 0)
      mOutType = IsNull(SqlReader(5), SerialNumberOutType.None)
      mArticleID = IsNull(SqlReader(6), 0)
      mRowVersion = SqlReader(7)
      If CloseReader Then SqlReader.Close()
      If Not mArticle Is Nothing Then mArticle.ID = mArticleID
      ' A loaded row counts as unchanged and complete. Notifying with an empty name signals that
      ' every property may have changed.
      SetIsChanged(False)
      SetObjectState(ObjectStateEnum.LoadComplete)
      ValidateMe()
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    Else
      ' The reader is closed once it runs out of rows, even when the caller asked to keep it open.
      SqlReader.Close()
      Return False
    End If
  End Function


  Protected Overrides Sub InitMe()
    ' mSqlId names the key column. The blank serial number is validated at once, so a new object
    ' starts invalid unless the parent rules allow a blank.
    mSqlId = "SerialNumberID"
    mSerialNumber = String.Empty
    ValidateMe()
  End Sub

  ''' <summary>
  ''' mID, the article and the row version are kept, so a cleared object still refers to its row
  ''' until something else changes them.
  ''' </summary>
  Protected Overrides Sub ClearMe()
    mSerialNumber = String.Empty
    mInID = 0
    mInType = SerialNumberInType.None
    mOutID = 0
    mOutType = SerialNumberOutType.None
    ValidateMe()
  End Sub

  Protected Overrides Sub SaveMe()
    ' The queued row is deleted before this row is written, so the stale link is gone before the
    ' new one is stored.
    If IsValid Then
      If mSerialNoToDelete IsNot Nothing Then
        mSerialNoToDelete.Delete()
      End If
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim sqlcmd As SqlCommand = SqlCon.CreateCommand
      sqlcmd.Parameters.AddWithValue("SerialNumber", mSerialNumber)
      sqlcmd.Parameters.AddWithValue("InID", mInID)
      sqlcmd.Parameters.AddWithValue("InType", mInType)
      sqlcmd.Parameters.AddWithValue("OutID", mOutID)
      sqlcmd.Parameters.AddWithValue("OutType", mOutType)
      sqlcmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))
      ' A zero mID means an insert. OUTPUT returns the new key and row version in one round trip,
      ' and OnIdChanged reports the new ID.
      If mID = 0 Then
        sqlcmd.CommandText = "Insert into SerialNumbers (SerialNumber, InID, InType, OutID, OutType, ArticleID) output inserted.SerialNumberID, inserted.RowVersion values (@SerialNumber, @InID, @InType, @OutID, @OutType, @ArticleID)"
        Using reader = sqlcmd.ExecuteReader()
          reader.Read()
          ChangeProperty(mID, reader.GetInt32(0))
          mRowVersion = reader.GetValue(1)
        End Using

        OnIdChanged()
      Else
        sqlcmd.Parameters.AddWithValue("SerialNumberID", mID)
        sqlcmd.Parameters.AddWithValue("RowVersion", mRowVersion)
        ' The RowVersion condition makes the update fail when another user saved the row in
        ' between. Zero affected rows raises a WarningException, and after a success the new
        ' RowVersion is read back for the next save.
        sqlcmd.CommandText = "Update SerialNumbers set SerialNumber=@SerialNumber, InID=@InID, InType=@InType, OutID=@OutID, OutType=@OutType, ArticleID=@ArticleID where SerialNumberID=@SerialNumberID and RowVersion=@RowVersion"
        If sqlcmd.ExecuteNonQuery = 0 Then Throw (New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName)))
        sqlcmd.CommandText = "Select RowVersion from SerialNumbers where SerialNumberID=@SerialNumberID"
        mRowVersion = sqlcmd.ExecuteScalar
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Serienr er ikke gyldig" & vbNewLine & mError)
    End If
  End Sub

  ''' <summary>
  ''' Last validation message. An empty message means valid; it is exposed through Error.
  ''' </summary>
  Dim mError As String

  ''' <summary>
  ''' A blank serial number is an error except under an OrderLine parent whose order is None,
  ''' Webshop or an unlisted type, or Credit with a template that has a nonzero ID and cannot be
  ''' invoiced. Example: Cash gives the error, Webshop does not, and any parent that is not an
  ''' OrderLine gives the error. IsValid is reset on every call, but "Error" is raised only when the
  ''' message changes.
  ''' </summary>
  Public Sub ValidateMe()
    Dim myError As String = String.Empty
    If mSerialNumber = String.Empty Then
      If TypeOf mParent Is OrderLine Then
        With DirectCast(mParent, OrderLine)
          Select Case .Order.OrderType
            Case OrderType.None, OrderType.Webshop
              'OK
            Case OrderType.Cash
              myError = "Serienr kan ikke være blankt"
            Case OrderType.Credit
              If .Order.OrderTemplate.ID <> 0 AndAlso .Order.OrderTemplate.CanBeInvoiced = False Then
                'Allowed
              Else
                myError = "Serienr kan ikke være blankt"
              End If
            Case Else
              'Allowed
          End Select
        End With
      Else
        myError = "Serienr kan ikke være blankt"
      End If
    End If
    If myError <> mError Then
      mError = myError
      OnPropertyChange("Error")
    End If

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)

    End If
  End Sub

  ''' <summary>
  ''' Reader is passed by reference. On the first call it is usually Nothing, so FetchMe opens it
  ''' with this parent's filter and hands it back, and later calls with the same reader just read
  ''' the next row. The caller repeats until False. mParent is not set here. An unlisted parent type
  ''' returns False.
  ''' </summary>
  Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean
    If TypeOf Parent Is OrderLine Then
      Return FetchMe(Reader, "(OutType=1 and OutID=" & Parent.ID & ") or (InType=2 and InID=" & Parent.ID & ")", False)
    ElseIf TypeOf Parent Is PurchaseOrderLine Then
      Return FetchMe(Reader, "(OutType=3 and OutID=" & Parent.ID & ") or (InType=1 and InID=" & Parent.ID & ")", False)
    ElseIf TypeOf Parent Is StockOrderLine Then
      With DirectCast(Parent, StockOrderLine)
        ' Without an article the method returns False. A positive LocationID restricts the
        ' subqueries to that location; otherwise they match lines with no location.
        If .Article.ID > 0 Then
          If .LocationID > 0 Then
            Return FetchMe(Reader, "ArticleID=" & .Article.ID & " and " & "((intype in (1,3,5) and InID in (select purchaseorderlineid from purchaseorderlines where articleid=" & .Article.ID & " and locationid=" & .LocationID & ")) or (intype=2 and InID in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & .Article.ID & " and (ordertype=1 or (ordertype=2 and invoiceno>0) or ordertype=3) and orderlines.locationid=" & .LocationID & "))) and (OutID=0 or (OutType=1 and OutID in (select OrderlineID from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & .Article.ID & " and (ordertype=0 or (ordertype=2 and (InvoiceNo is null or InvoiceNo=0))))))", False)
          Else
            Return FetchMe(Reader, "ArticleID=" & .Article.ID & " and " & "((intype in (1,3,5) and InID in (select purchaseorderlineid from purchaseorderlines where articleid=" & .Article.ID & " and locationid is null)) or (intype=2 and InID in (select orderlineid from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & .Article.ID & " and (ordertype=1 or (ordertype=2 and invoiceno>0) or ordertype=3) and orderlines.locationid is null))) and (OutID=0 or (OutType=1 and OutID in (select OrderlineID from orderlines inner join orders on orderlines.orderid=orders.orderid where articleid=" & .Article.ID & " and (ordertype=0 or (ordertype=2 and (InvoiceNo is null or InvoiceNo=0))))))", False)
          End If
        Else
          Return False
        End If
      End With
    ElseIf TypeOf Parent Is StockChangeLine Then
      Return FetchMe(Reader, "(OutType in (2,3,4) and OutID=" & Parent.ID & ") or (InType in (1,3,5) and InID=" & Parent.ID & ")", False)
    ElseIf TypeOf Parent Is StockTransferOrderLine Then
      Return FetchMe(Reader, "(OutType=4 and OutID=" & Parent.ID & ") or (InType=5 and InID=" & Parent.ID & ")", False)
    End If
  End Function

  Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' Per-column errors are always empty, so bindings see only the single message from Error.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return mSerialNumber
  End Function

  ''' <summary>
  ''' The object becomes an unsaved copy: the links, cached lines and ID are dropped, and the
  ''' article is kept. The serial number is blanked and then assigned through lv, so the setter sees
  ''' a change and runs the parent-based lookup, which may load an existing row into this object.
  ''' </summary>
  Public Overrides Sub MakeCopy()
    mInID = 0
    mInType = SerialNumberInType.None
    mOutID = 0
    mOutType = SerialNumberOutType.None
    mInObject = Nothing
    mObjectState = ObjectStateEnum.NewCopy
    mOrderLine = Nothing
    mOutObject = Nothing
    mID = 0
    Dim mySerNum As String = mSerialNumber
    mSerialNumber = String.Empty
    lv = mySerNum
  End Sub
End Class
