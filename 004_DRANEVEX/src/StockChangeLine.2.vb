' Represents a stock change line: a PurchaseOrderLines row with LineType=2, loaded through the
' ObjectBase framework and exposed as read-only properties with attribute metadata. Fill and
' FetchMe read the same columns into private fields. Fill also joins in the summed Count of the
' LineType=1 rows that share PurchaseOrderID and LineID. FetchMe leaves that sum to
' RefreshOrdered, which runs when OrderedCount is first read. Article, Location, SizeColor and
' Order are built on first access from the stored ids. SaveMe and DeleteMe throw, so instances are
' only read, never written.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClassAttribute("Order.OrderType,PurchaseDate,Order.Supplier.Name,OrderedCount," & _
    "Count,SizeColor,Price,Discount,NetAmount,SerialNumbersString", "PurchaseDate", "LagerEndring", "LagerEndringer")> _
Public Class StockChangeLine
    Inherits ObjectBase
    Implements IChild

    Sub New()
        MyBase.New()
        Init()
    End Sub
    ''' <summary>
    ''' An ID of 0, or a Fetch that returns False, falls back to Init, which leaves the object in
    ''' its empty state. A successful fetch skips Init.
    ''' </summary>
    Sub New(ByVal ID As Integer)
        MyBase.New()
        If Not (ID <> 0 AndAlso Fetch(ID)) Then Init()
    End Sub
    Private mInfo As String
    Private mPurchaseDate As Nullable(Of Date)
    Private mLocationID As Integer
    Private mLocation As Location
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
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
    Private mOrderedCount As Decimal
    Private mAveragePrice As Decimal
    ''' <summary>
    ''' Tells whether mOrderedCount holds the database sum. Fill sets it True, while FetchMe and
    ''' ClearMe set it False so the next OrderedCount read reloads it.
    ''' </summary>
    Private mOrderedUpdated As Boolean
    <ALTALIOAttribute(PropertyType.Reference, , 100, "Vare", True)> _
    Public ReadOnly Property Article As Article
        Get
            ' The Article is created from mArticleID on first access. Later fetches change its ID
            ' in place instead of replacing the instance.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle
        End Get
    End Property
    <ALTALIOAttribute(, , 100, "Beskrivelse")> _
    Public ReadOnly Property Description As String
        Get
            Return mDescription
        End Get
    End Property
    <ALTALIOAttribute(, , 100, "Antall endret")> _
    Public ReadOnly Property Count As Decimal
        Get
            Return mCount
        End Get
    End Property
    <ALTALIOAttribute(, "n", 100, "Pris")> _
    Public ReadOnly Property Price As Decimal
        Get
            Return mPrice
        End Get
    End Property
    <ALTALIOAttribute(, "n", 100, "Rabatt")> _
    Public ReadOnly Property Discount As Decimal
        Get
            Return mDiscount
        End Get
    End Property

    <ALTALIOAttribute(, "n", 100, "Frakt")> _
    Public ReadOnly Property Freight As Decimal
        Get
            Return mFreight
        End Get
    End Property
    <ALTALIOAttribute(, , 100, "Antall tastet")> _
    Public ReadOnly Property OrderedCount As Decimal
        Get
            ' Reading the property can query the database when the sum was not loaded with the
            ' row.
            If Not mOrderedUpdated Then RefreshOrdered()
            Return mOrderedCount
        End Get
    End Property
    <ALTALIOAttribute(, , 100, "Snittpris")> _
    Public ReadOnly Property AveragePrice As Decimal
        Get
            Return mAveragePrice
        End Get
    End Property
    <ALTALIOAttribute(, "n", 100, "Nettobeløp")> _
    Public ReadOnly Property NetAmount As Decimal
        Get
            ' Discount is a percentage applied to Count times Price, and Freight is added once,
            ' undiscounted. For example, Count 2, Price 100, Discount 10 and Freight 5 give
            ' 2*100*90/100+5 = 185.
            Return mCount * mPrice * (100 - mDiscount) / 100 + mFreight
        End Get
    End Property


    <ALTALIOAttribute(PropertyType.List, , 100, "Serienr", , True, True)> _
    Public ReadOnly Property SerialNumbers As SmartList(Of SerialNumber)
        Get
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
            End If
            Return mSerialNumbers
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Reference, , 100, "Lager", True)> _
    Public ReadOnly Property Location As Location
        Get
            If mLocation Is Nothing Then
                mLocation = New Location(mLocationID)
                mLocation.SetDenyCreate(True)
            End If
            Return mLocation
        End Get
    End Property
    <ALTALIOAttribute(, "g", 100, "Dato")> _
    Public ReadOnly Property PurchaseDate As Nullable(Of Date)
        Get
            Return mPurchaseDate
        End Get
    End Property
    <ALTALIOAttribute(, , 200, "Linjeinfo")> _
    Public ReadOnly Property Info As String
        Get
            Return mInfo
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, , 100, "Frg/str", True)> _
    Public ReadOnly Property SizeColor As SizeColor
        Get
            If mSizeColor Is Nothing Then
                ' Unlike Article and Location, the SizeColor comes from Cache(Of SizeColor)
                ' instead of a new instance.
                mSizeColor = Cache(Of SizeColor).GetID(mSizeColorID)
                mSizeColor.SetDenyCreate(True)
            End If
            Return mSizeColor
        End Get
    End Property
    <ALTALIOAttribute(, , 150, "Serienummer")> _
    Public ReadOnly Property SerialNumbersString As String
        Get
            ' Joins the lv value of each serial number with ", ", in list order. With no serial
            ' numbers the result is an empty string.
            If SerialNumbers.Count > 0 Then
                Dim sns(SerialNumbers.Count - 1) As String
                For i As Integer = 0 To SerialNumbers.Count - 1
                    sns(i) = SerialNumbers(i).lv
                Next
                Return String.Join(", ", sns)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, , 100, "Ordre", True)> _
    Public ReadOnly Property Order As StockChangeOrder
        Get
            ' Fill and FetchMe do not re-point an existing mParent, so the Order object keeps the
            ' parent id it was created with.
            If mParent Is Nothing Then
                mParent = New StockChangeOrder(mParentID)
            End If
            Return mParent
        End Get
    End Property
    Protected Overrides Sub DeleteMe()
        ' Lines cannot be deleted through this class; the call raises a WarningException.
        Throw New WarningException("Kan ikke slette en endringslinje")
    End Sub

    ''' <summary>
    ''' Each call consumes one row. The first call, with SqlReader Nothing, builds the query and
    ''' returns the open reader through ByRef, and later calls with that reader load the next rows.
    ''' When the rows run out, the reader is closed and False is returned. A non-empty Filter is
    ''' added to both the subquery and the outer query.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
            If String.IsNullOrEmpty(Filter) Then
                Cmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderLines.PurchaseOrderID, " & _
                        "PurchaseOrderLines.LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, " & _
                        "PurchaseOrderLines.LocationID, SizeColorID, PurchaseDate, O.O, Discount, Info " & _
                        "from PurchaseOrderLines " & _
                        "left join (select PurchaseOrderId, LineID, sum([count]) as O " & _
                        "from purchaseorderlines where linetype=1 group by PurchaseOrderId,LineID) " & _
                        "as O on PurchaseOrderLines.PurchaseOrderId=O.PurchaseOrderId " & _
                        "and PurchaseOrderLines.LineiD=O.LineID " & _
                        "where LineType=2"
            Else
                Cmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderLines.PurchaseOrderID, " & _
                        "PurchaseOrderLines.LineID, ArticleID, Description, [Count], Price, Freight, ToRecieveAverage, " & _
                        "PurchaseOrderLines.LocationID, SizeColorID, PurchaseDate, O.O, Discount, Info " & _
                        "from PurchaseOrderLines " & _
                        "left join (select PurchaseOrderId, LineID, sum([count]) as O " & _
                        "from purchaseorderlines where linetype=1 and " & Filter & _
                        " group by PurchaseOrderId,LineID) " & _
                        "as O on PurchaseOrderLines.PurchaseOrderId=O.PurchaseOrderId " & _
                        "and PurchaseOrderLines.LineiD=O.LineID " & _
                        "where LineType=2 and " & Filter
            End If
            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            ' With CloseConnection, closing the reader also closes SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)

        End If
        ' Columns are read by position, so the indexes must follow the SELECT order. Here O.O is
        ' 12, Discount 13 and Info 14, while FetchMe, which lacks O.O, reads Discount at 12 and
        ' Info at 13.
        If SqlReader.Read() Then
            mID = SqlReader(0)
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
            ' A NULL PurchaseDate becomes the current time, not Nothing.
            mPurchaseDate = IsNull(SqlReader(11), Now)
            mOrderedCount = IsNull(SqlReader(12), 0)
            mDiscount = IsNull(SqlReader(13), 0)
            mInfo = If(SqlReader.IsDBNull(14), String.Empty, SqlReader.GetString(14))
            ' The ordered sum came with the row, so OrderedCount will not query again.
            mOrderedUpdated = True
            ' Reference objects that were already created follow the new ids, so code that holds
            ' them sees the new row.
            If mArticle IsNot Nothing Then
                mArticle.ID = mArticleID
            End If
            If mSizeColor IsNot Nothing Then
                mSizeColor.ID = mSizeColorID
            End If
            If mLocation IsNot Nothing Then
                mLocation.ID = mLocationID
            End If

            ' The line is marked as fetched and unchanged. Unlike FetchMe, Fill does not raise
            ' OnIdChanged or OnPropertyChange.
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            SetIsChanged(False)
            Return True
        Else
            SqlReader.Close()
            Return False

        End If
    End Function
    ''' <summary>
    ''' FetchMe loads a single row without the ordered sum. The reader is closed after that row only
    ''' when CloseReader is True, so a caller passing False can keep reading.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
            Cmd.CommandText = "Select PurchaseOrderLineID, PurchaseOrderLines.PurchaseOrderID, " & _
                        "LineID, ArticleID, Description, " & _
                        "[Count], Price, Freight, ToRecieveAverage, " & _
                        "PurchaseOrderLines.LocationID, SizeColorID, PurchaseDate, " & _
                        "Discount, Info " & _
                        "from PurchaseOrderLines " & _
                        "where LineType=2"
            If Filter <> "" Then
                Cmd.CommandText &= " and " & Filter
            End If
            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)

        End If
        If SqlReader.Read() Then
            mID = SqlReader(0)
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
            mInfo = If(SqlReader.IsDBNull(13), String.Empty, SqlReader.GetString(13))
            ' The reader is closed before the references are re-pointed and the notifications are
            ' raised.
            If CloseReader Then SqlReader.Close()
            If mArticle IsNot Nothing Then
                mArticle.ID = mArticleID
            End If
            If mSizeColor IsNot Nothing Then
                mSizeColor.ID = mSizeColorID
            End If
            If mLocation IsNot Nothing Then
                mLocation.ID = mLocationID
            End If

            ' False makes the first read of OrderedCount run RefreshOrdered.
            mOrderedUpdated = False
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            SetIsChanged(False)
            ' The notifications are raised only after every field and the object state are set, so
            ' handlers see the loaded values.
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' mSqlId names the key column of PurchaseOrderLines for the base class.
        mSqlId = "PurchaseOrderLineID"
        mDescription = String.Empty
        mInfo = String.Empty
        mIsValid = True
    End Sub
    ''' <summary>
    ''' mFreight, mAveragePrice and mParentID keep their values here. Existing reference objects are
    ''' cleared in place rather than dropped.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mLineID = 0
        mArticleID = 0
        mLocationID = 0
        mInfo = String.Empty
        mSizeColorID = 0
        mCount = 0
        If mArticle IsNot Nothing Then
            mArticle.Clear()
        End If
        If mSizeColor IsNot Nothing Then
            mSizeColor.Clear()
        End If
        If mLocation IsNot Nothing Then
            mLocation.Clear()
        End If
        mDescription = String.Empty
        mPurchaseDate = Nothing
        mOrderedCount = 0
        mPrice = 0
        mDiscount = 0
        mOrderedUpdated = False
        mIsValid = True
    End Sub
    Protected Overrides Sub SaveMe()
        ' Saving is refused in the same way as deleting.
        Throw New WarningException("Kan ikke lagre en endringslinje")
    End Sub
    ''' <summary>
    ''' VB names are case-insensitive, so this is an overload of Fill, told apart by its parameter
    ''' types. A parent with ID 42 yields the filter "PurchaseOrderID=42".
    ''' </summary>
    Public Function fill(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.Fill
        Return Me.Fill(SqlReader, "PurchaseOrderID=" & Parent.ID)
    End Function
    Public Sub RefreshOrdered()
        ' Nothing happens when the sum is already loaded or when mLineID is 0. In the second case
        ' the flag stays False, so each OrderedCount read checks again.
        If Not mOrderedUpdated AndAlso mLineID > 0 Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("PurchaseOrderID", IsNullIDDB(mParent, mParentID))
            Cmd.Parameters.AddWithValue("LineID", mLineID)
            Cmd.CommandText = "Select sum(Count) from purchaseorderlines " & _
                "where PurchaseOrderID=@PurchaseOrderID and LineID=@LineID " & _
                "and LineType=1"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' SUM over no rows returns NULL, which becomes 0. The connection is closed right after
            ' the scalar is read.
            mOrderedCount = IsNull(Cmd.ExecuteScalar, 0)
            SqlCon.Close()
            mOrderedUpdated = True
        End If
    End Sub
End Class
