' Represents one read-only stock adjustment line, loaded from PurchaseOrderLines rows whose
' LineType is 2, with its article, location, size/colour and parent order created lazily on first
' access. Fill and FetchMe both copy the row's columns into the private fields and mark the object
' as read and unchanged. Fill also reads a pre-summed count of the matching LineType 1 rows.
' FetchMe leaves that count for RefreshOrdered to query when OrderedCount is first read. SaveMe
' and DeleteMe throw a WarningException, so storing or removing a line through them fails.
' NetAmount and SerialNumbersString are recomputed from the loaded fields on every read.
Imports PELLANOR
Imports System.Xml.XPath

''' <summary>
''' The comma-separated paths refer to this class's properties by name, with dotted steps through
''' Order, so they have to follow any property rename.
''' </summary>
<ALTALIOClass("Order.OrderType,PurchaseDate,Order.Supplier.Name,OrderedCount,Count,SizeColor,Price,Discount,NetAmount,SerialNumbersString", "PurchaseDate", "LagerEndring", "LagerEndringer")>
Public Class StockChangeLine
  Inherits ObjectBase
  Implements IChild

  Private mInfo As String
  Private mPurchaseDate As Nullable(Of Date)


  Private mLocationID As Integer
  Private mLocation As Location
  Private mSizeColorID As Integer
  Private mSizeColor As SizeColor
  ''' <summary>
  ''' mParent is only built from mParentID when Order is first read; Fill and FetchMe set
  ''' mParentID, not mParent.
  ''' </summary>
  Private mParent As StockChangeOrder
  Private mParentID As Integer
  Private mSerialNumbers As SmartList(Of SerialNumber)


  Private mLineID As Integer
  Private mArticle As Article
  Private mArticleID As Integer
  Private mDescription As String
  Private mCount As Decimal
  Private mPrice As Decimal
  Private mDiscount As Decimal
  Private mFreight As Decimal
  ''' <summary>
  ''' mOrderedCount is the summed Count of the LineType 1 rows with the same PurchaseOrderID and
  ''' LineID. mOrderedUpdated says whether that sum is already loaded, so OrderedCount knows
  ''' whether a query is still needed.
  ''' </summary>
  Private mOrderedCount As Decimal
  Private mAveragePrice As Decimal
  Private mOrderedUpdated As Boolean


  Public Sub New()
    Init()
  End Sub
  ''' <summary>
  ''' An ID of 0 skips the database. Otherwise the line is looked up by PurchaseOrderLineID, and
  ''' Init runs only when no row matches.
  ''' </summary>
  Public Sub New(ByVal ID As Integer)
    If ID = 0 OrElse FetchMe(Nothing, "PurchaseOrderLineID=" & ID) = False Then Init()
  End Sub

  ''' <summary>
  ''' Built once from mArticleID with SetDenyCreate(True). Later fills change the ID of this same
  ''' instance instead of replacing it.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Object, "", 100, "Vare", True)>
  Public ReadOnly Property Article As Article
    Get
      If mArticle Is Nothing Then
        mArticle = New Article(mArticleID)
        mArticle.SetDenyCreate(True)
      End If
      Return mArticle
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "", 100, "Beskrivelse")>
  Public ReadOnly Property Description As String
    Get
      Return mDescription
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "", 100, "Antall endret")>
  Public ReadOnly Property Count As Decimal
    Get
      Return mCount
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "n", 100, "Pris")>
  Public ReadOnly Property Price As Decimal
    Get
      Return mPrice
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "n", 100, "Rabatt")>
  Public ReadOnly Property Discount As Decimal
    Get
      Return mDiscount
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "n", 100, "Frakt")>
  Public ReadOnly Property Freight As Decimal
    Get
      Return mFreight
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "", 100, "Antall tastet")>
  Public ReadOnly Property OrderedCount As Decimal
    Get
      ' After FetchMe the flag is False, so the first read runs one query in RefreshOrdered.
      ' After Fill it is True because the join already supplied the sum.
      If mOrderedUpdated = False Then
        RefreshOrdered()
      End If
      Return mOrderedCount
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "", 100, "Snittpris")>
  Public ReadOnly Property AveragePrice As Decimal
    Get
      Return mAveragePrice
    End Get
  End Property

  ''' <summary>
  ''' Discount is a percentage and freight is added after it. For example, Count 3, Price 200,
  ''' Discount 10 and Freight 50 give 3*200*90/100 + 50 = 590.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Str, "n", 100, "Nettobeløp")>
  Public ReadOnly Property NetAmount As Decimal
    Get
      Return ((mCount * mPrice * (100 - mDiscount)) / 100) + mFreight
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.List, "", 100, "Serienr", False, True, True)>
  Public ReadOnly Property SerialNumbers As SmartList(Of SerialNumber)
    Get
      ' Created empty on first access, with this line passed to the list as its owner.
      If mSerialNumbers Is Nothing Then mSerialNumbers = New SmartList(Of SerialNumber)(Me)
      Return mSerialNumbers
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Object, "", 100, "Lager", True)>
  Public ReadOnly Property Location As Location
    Get
      If mLocation Is Nothing Then
        mLocation = New Location(mLocationID)
        mLocation.SetDenyCreate(True)
      End If
      Return mLocation
    End Get
  End Property

  ''' <summary>
  ''' Fill and FetchMe pass Now as the IsNull fallback for this column. ClearMe sets it back to
  ''' Nothing.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Str, "g", 100, "Dato")>
  Public ReadOnly Property PurchaseDate As Nullable(Of Date)
    Get
      Return mPurchaseDate
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "", 200, "Linjeinfo")>
  Public ReadOnly Property Info As String
    Get
      Return mInfo
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Object, "", 100, "Frg/str", True)>
  Public ReadOnly Property SizeColor As SizeColor
    Get
      If mSizeColor Is Nothing Then
        ' Taken from Cache(Of SizeColor) rather than constructed like Article and Location;
        ' SetDenyCreate is applied to the instance the cache returns.
        mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
        mSizeColor.SetDenyCreate(True)
      End If
      Return mSizeColor
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Str, "", 150, "Serienummer")>
  Public ReadOnly Property SerialNumbersString As String
    Get
      ' Serials are joined with a comma and a space, for example "A1, B2". With no serial
      ' numbers the result is String.Empty.
      If SerialNumbers.Count > 0 Then
        Dim l(SerialNumbers.Count - 1) As String
        For i As Integer = 0 To SerialNumbers.Count - 1
          l(i) = SerialNumbers(i).SerialNumber
        Next
        Return String.Join(", ", l)
      End If
      Return String.Empty
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Object, "", 100, "Ordre", True)>
  Public ReadOnly Property Order As StockChangeOrder
    Get
      ' It is built from mParentID on first access and is not
      ' rebuilt when a later fill changes mParentID.
      If mParent Is Nothing Then
        mParent = New StockChangeOrder(mParentID)
      End If
      Return mParent
    End Get
  End Property



  Protected Overrides Sub DeleteMe()
    Throw New System.ComponentModel.WarningException("Kan ikke slette en endringslinje")
  End Sub


  ''' <summary>
  ''' Reads the next row from the given reader. When SqlReader is Nothing, it runs its own query
  ''' and returns the reader through ByRef, so repeated calls walk the remaining rows. When no row
  ''' is left, it returns False and closes the reader.
  ''' </summary>
  Public Overloads Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
    If SqlReader Is Nothing Then
      Dim sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
      ' The left join adds, for each PurchaseOrderID and LineID, the summed Count of the
      ' LineType 1 rows as column O. A line with no LineType 1 match gets NULL there. The filter
      ' is applied both inside that subquery and to the outer LineType 2 rows.
      If String.IsNullOrEmpty(Filter) = True Then
        sqlcmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderLines.PurchaseOrderID, PurchaseOrderLines.LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, PurchaseOrderLines.LocationID, SizeColorID, PurchaseDate, O.O, Discount, Info from PurchaseOrderLines left join (select PurchaseOrderId, LineID, sum([count]) as O from purchaseorderlines where linetype=1 group by PurchaseOrderId,LineID) as O on PurchaseOrderLines.PurchaseOrderId=O.PurchaseOrderId and PurchaseOrderLines.LineiD=O.LineID where LineType=2"
      Else
        sqlcmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderLines.PurchaseOrderID, PurchaseOrderLines.LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, PurchaseOrderLines.LocationID, SizeColorID, PurchaseDate, O.O, Discount, Info from PurchaseOrderLines left join (select PurchaseOrderId, LineID, sum([count]) as O from purchaseorderlines where linetype=1 and " & Filter & " group by PurchaseOrderId,LineID) as O on PurchaseOrderLines.PurchaseOrderId=O.PurchaseOrderId and PurchaseOrderLines.LineiD=O.LineID where LineType=2 and " & Filter
      End If

      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

      ' With CloseConnection, closing this reader also closes SqlCon.
      SqlReader = sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
      mID = CInt(SqlReader(0))
      mParentID = IsNull(SqlReader(1), 0)
      mLineID = IsNull(SqlReader(2), 0)
      mArticleID = IsNull(SqlReader(3), 0)
      mDescription = IsNull(SqlReader(4), String.Empty)
      mCount = IsNull(SqlReader(5), 0)
      mPrice = IsNull(SqlReader(6), 0)
      mFreight = IsNull(SqlReader(7), 0)
      mAveragePrice = IsNull(SqlReader(8), 0)
      mLocationID = IsNull(SqlReader(9), 0)
      mSizeColorID = IsNull(SqlReader(10), 0)
      mPurchaseDate = IsNull(SqlReader(11), Now)

      ' Column 12 is the pre-summed ordered count, so the flag is set True below and
      ' OrderedCount will not query again.
      mOrderedCount = IsNull(SqlReader(12), 0)
      mDiscount = IsNull(SqlReader(13), 0)
      ' Read with GetString, so the Info column must hold text.
      mInfo = If(SqlReader.IsDBNull(14) = True, String.Empty, SqlReader.GetString(14))
      mOrderedUpdated = True


      ' Related objects that were already created are given the new IDs instead of being
      ' discarded, so references that callers hold stay tied to this line.
      If mArticle IsNot Nothing Then mArticle.ID = mArticleID
      If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
      If mLocation IsNot Nothing Then mLocation.ID = mLocationID

      SetObjectState(IObjectBase.ObjectStateEnum.Read)
      SetIsChanged(False)
      Return True
    End If
    SqlReader.Close()
    Return False
  End Function

  ''' <summary>
  ''' Loads a single line matching Filter. This column list has no ordered sum, so Discount and
  ''' Info sit at indexes 12 and 13 here instead of 13 and 14 as in Fill. CloseReader controls
  ''' whether the reader is closed after a successful read. When no row is found, the reader is
  ''' always closed.
  ''' </summary>
  Protected Overloads Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
      sqlcmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderLines.PurchaseOrderID, LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, PurchaseOrderLines.LocationID, SizeColorID, PurchaseDate, Discount, Info from PurchaseOrderLines where LineType=2"

      If Filter <> "" Then sqlcmd.CommandText &= " and " & Filter
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      mID = CInt(SqlReader(0))
      mParentID = IsNull(SqlReader(1), 0)
      mLineID = IsNull(SqlReader(2), 0)

      mArticleID = IsNull(SqlReader(3), 0)
      mDescription = IsNull(SqlReader(4), String.Empty)
      mCount = IsNull(SqlReader(5), 0)
      mPrice = IsNull(SqlReader(6), 0)
      mFreight = IsNull(SqlReader(7), 0)
      mAveragePrice = IsNull(SqlReader(8), 0)
      mLocationID = IsNull(SqlReader(9), 0)
      mSizeColorID = IsNull(SqlReader(10), 0)
      mPurchaseDate = IsNull(SqlReader(11), Now)

      mDiscount = IsNull(SqlReader(12), 0)
      mInfo = If(SqlReader.IsDBNull(13) = True, String.Empty, SqlReader.GetString(13))

      If CloseReader Then SqlReader.Close()

      If mArticle IsNot Nothing Then mArticle.ID = mArticleID
      If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
      If mLocation IsNot Nothing Then mLocation.ID = mLocationID
      ' The ordered sum was not read, so the flag is cleared and OrderedCount fetches it on
      ' demand.
      mOrderedUpdated = False
      SetObjectState(IObjectBase.ObjectStateEnum.Read)
      SetIsChanged(False)

      ' Raised only after all fields and the object state are set, so handlers see the loaded
      ' values.
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    End If
    SqlReader.Close()

    Return False
  End Function

  ''' <summary>
  ''' mSqlId names the key column that the ID constructor filters on.
  ''' </summary>
  Protected Overrides Sub InitMe()
    mSqlId = "PurchaseOrderLineID"
    mDescription = String.Empty
    mInfo = String.Empty
    mIsValid = True
  End Sub

  ''' <summary>
  ''' Resets the loaded values and clears the related objects in place rather than dropping them,
  ''' matching how the fills reuse those instances.
  ''' </summary>
  Protected Overrides Sub ClearMe()
    mLineID = 0
    mArticleID = 0
    mLocationID = 0
    mInfo = String.Empty
    mSizeColorID = 0
    mCount = 0
    If mArticle IsNot Nothing Then mArticle.Clear()
    If mSizeColor IsNot Nothing Then mSizeColor.Clear()
    If mLocation IsNot Nothing Then mLocation.Clear()

    mDescription = String.Empty
    mPurchaseDate = Nothing
    mOrderedCount = 0
    mPrice = 0
    mDiscount = 0
    mOrderedUpdated = False

    mIsValid = True
  End Sub

  Protected Overrides Sub SaveMe()
    Throw New System.ComponentModel.WarningException("Kan ikke lagre en endringslinje")
  End Sub


  ''' <summary>
  ''' Loads the lines of one parent order through a PurchaseOrderID filter. The lowercase name
  ''' still overloads Fill, because Visual Basic names are case-insensitive.
  ''' </summary>
  Public Overloads Function fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.Fill
    Return Fill(SqlReader, "PurchaseOrderID=" & Parent.ID)
  End Function

  ''' <summary>
  ''' Returns at once when the sum is already loaded or the line has no positive LineID, leaving
  ''' mOrderedCount unchanged. Otherwise it sums Count over the LineType 1 rows of the same order
  ''' and line, using 0 as the fallback.
  ''' </summary>
  Public Sub RefreshOrdered()
    If mOrderedUpdated OrElse mLineID <= 0 Then Return
    Dim sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
    sqlcmd.Parameters.AddWithValue("PurchaseOrderID", IsNullIDDB(mParent, mParentID))
    sqlcmd.Parameters.AddWithValue("LineID", mLineID)
    sqlcmd.CommandText = "Select sum(Count) from purchaseorderlines where PurchaseOrderID=@PurchaseOrderID and LineID=@LineID and LineType=1"

    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    mOrderedCount = IsNull(sqlcmd.ExecuteScalar(), 0)
    ' The shared connection is closed afterwards. Callers should not expect SqlCon to stay open
    ' across this call, for example while a Fill reader is still being read.
    SqlCon.Close()
    mOrderedUpdated = True
  End Sub

End Class
