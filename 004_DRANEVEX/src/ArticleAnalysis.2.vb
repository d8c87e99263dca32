' Computes stock age and turnover figures per article on SQL Server and exposes each article's
' result as a read-only row. GetInfo picks one of several query texts depending on the requested
' locations and can restrict the result to positive stock. It then runs the query with the
' reference date and cut-off date and builds one ArticleAnalysis per returned row. Progress is
' reported through the shared Status event before the query and again before the list is filled.
' Each row keeps only the article id and loads the Article itself from the cache on first access.
Imports PELLANOR

<ALTALIOClass("ArticleNo,ArticleName,FirstInDate,LastOutDate,AverageStock,AverageDaysInStock,Stock,Sales", "", "Vareanalyse", "Vareanalyser")>
Public Class ArticleAnalysis
  Inherits PELLANOR.ObjectBase

  Public Shared Function GetInfo(dateTime As Date, includeNagativeStock As Boolean, inCutOffDate As Date?, locationIds As List(Of Integer)) As PELLANOR.SmartList(Of ArticleAnalysis)
    RaiseEvent Status("Beregner liggetid på SQL server...")
    Dim ret As New PELLANOR.SmartList(Of ArticleAnalysis)
    Using _sqlManager = New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
      ' nullif makes avgDays NULL for articles without sales. The outer query keeps only
      ' stock-controlled articles whose first purchase is before @cutOff.
      Using _command = New SqlClient.SqlCommand("select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join (select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from (select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid where firstIn<@cutOff and stockControl=1", _sqlManager)
        ' With no list or an empty one, the base query runs unfiltered. A single 0 selects lines
        ' without a location, and a single other id is bound as a parameter. Several ids are
        ' inlined into an in list; if 0 is among them, lines without a location are included too
        ' and only positive ids go into the list.
        If Not locationIds Is Nothing Then
          If locationIds.Count = 1 Then
            If locationIds(0) = 0 Then
              _command.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join (select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from (select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where locationid is null and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.locationid is null and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid where firstIn<@cutOff and stockControl=1"
            Else
              _command.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join (select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from (select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where locationid=@locationid and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.locationid=@locationid and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid where firstIn<@cutOff and stockControl=1"
              _command.Parameters.AddWithValue("locationid", locationIds(0))
            End If
          ElseIf locationIds.Count > 1 Then
            If locationIds.Contains(0) Then
              Dim _locationIds = String.Join(",", locationIds.Where(Function(l) l > 0).Select(Function(x) x.ToString).ToArray)
              _command.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join (select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from (select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where (locationid is null or locationid in (" & _locationIds & ")) and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where (orderlines.locationid is null or orderlines.locationid in (" & _locationIds & ")) and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid where firstIn<@cutOff and stockControl=1"
            Else
              Dim _locationIds = String.Join(",", locationIds.Select(Function(x) x.ToString()).ToArray)
              _command.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join (select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from (select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where locationid in (" & _locationIds & ") and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.locationid in (" & _locationIds & ") and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid where firstIn<@cutOff and stockControl=1"
            End If
          End If
        End If
        ' The condition is appended to the outer where clause, so every query text must keep that
        ' clause last. It also drops articles whose stock is exactly 0.
        If Not includeNagativeStock Then
          _command.CommandText &= " and purchase-sales>0"
        End If
        ' Both dates are bound once the text is final. The location parameter is added earlier,
        ' and only in the single-location branch.
        _command.Parameters.AddWithValue("dateTime", dateTime)
        _command.Parameters.AddWithValue("CutOff", inCutOffDate)
        _sqlManager.Open()
        Using _reader = _command.ExecuteReader()
          RaiseEvent Status("Legger til varer i listen...")
          Do While _reader.Read
            ' Ordinals follow the select list: 7 is purchases minus sales (the stock) and 8 is the
            ' sales total. Article number, name and avgStock are read without null checks, while
            ' the dates and avgDays map NULL to an empty nullable.
            Dim _id As Integer = _reader.GetInt32(0)
            Dim _articleNo As String = _reader.GetString(1)
            Dim _articleName As String = _reader.GetString(2)
            Dim _firstInDate As Date? = If(_reader.IsDBNull(3), New Date?, _reader.GetDateTime(3))
            Dim _lastOutDate As Date? = If(_reader.IsDBNull(4), New Date?, _reader.GetDateTime(4))
            Dim _averageStock As Decimal = _reader.GetDecimal(5)
            Dim _averageDaysInStock As Decimal? = If(_reader.IsDBNull(6), New Decimal?, _reader.GetDecimal(6))
            Dim _analysis = New ArticleAnalysis(_id, _articleNo, _articleName, _firstInDate, _lastOutDate, _averageStock, _averageDaysInStock, _reader.GetDecimal(7), _reader.GetDecimal(8))
            ret.Add(_analysis)
          Loop
        End Using
      End Using
    End Using
    Return ret
  End Function

  ''' <summary>
  ''' Shared event, so handlers attach to the type rather than to an instance.
  ''' </summary>
  Public Shared Event Status(text As String)

#Region " Declarations "

  ''' <summary>
  ''' Only the article id comes from the query; the Article object is loaded on demand.
  ''' </summary>
  Private mArticleId As Integer
  Private mArticle As Article
  Private _ArticleNo As String
  Private _ArticleName As String
  Private _FirstInDate As Date?
  Private _LastOutDate As Date?
  Private _AverageStock As Decimal
  Private _AverageDaysInStock As Decimal?
  Private _Stock As Decimal
  Private _Sales As Decimal

#End Region  ' Declarations

#Region " Constructors "

  ''' <summary>
  ''' Sets every value once. The class has no setters, so each row is a snapshot of one GetInfo run.
  ''' </summary>
  Public Sub New(articleId As Integer, articleNo As String, articleName As String, firstInDate As Date?, lastOutDate As Date?, averageStock As Decimal, averageDaysInStock As Decimal?, stock As Decimal, sales As Decimal)
    mArticleId = articleId
    _ArticleNo = articleNo
    _ArticleName = articleName
    _FirstInDate = firstInDate
    _LastOutDate = lastOutDate
    _AverageStock = averageStock
    _AverageDaysInStock = averageDaysInStock
    _Stock = stock
    _Sales = sales
  End Sub

#End Region  ' Constructors

#Region " Properties "

  <ALTALIOAttribute(PropertyType.Text, "", 70, "Varenummer")>
  Public ReadOnly Property ArticleNo As String
    Get
      Return _ArticleNo
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Text, "", 180, "Varenavn")>
  Public ReadOnly Property ArticleName As String
    Get
      Return _ArticleName
    End Get
  End Property

  ''' <summary>
  ''' Earliest purchase date before the reference date.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Text, "g", 100, "Første kjøp")>
  Public ReadOnly Property FirstInDate As Date?
    Get
      Return _FirstInDate
    End Get
  End Property

  ''' <summary>
  ''' Latest invoice date before the reference date; empty when the article had no sales.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Text, "g", 100, "Siste salg")>
  Public ReadOnly Property LastOutDate As Date?
    Get
      Return _LastOutDate
    End Get
  End Property

  ''' <summary>
  ''' Stock-days divided by the days from the first purchase to the reference date.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Text, "n", 100, "Snittlager")>
  Public ReadOnly Property AverageStock As Decimal
    Get
      Return _AverageStock
    End Get
  End Property

  ''' <summary>
  ''' Stock-days divided by total sales; empty for articles with no sales.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Text, "n", 100, "Liggetid")>
  Public ReadOnly Property AverageDaysInStock As Decimal?
    Get
      Return _AverageDaysInStock
    End Get
  End Property

  ''' <summary>
  ''' Purchases minus sales up to the reference date.
  ''' </summary>
  <ALTALIOAttribute(PropertyType.Text, "n", 100, "Saldo")>
  Public ReadOnly Property Stock As Decimal
    Get
      Return _Stock
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Text, "n", 100, "Salg")>
  Public ReadOnly Property Sales As Decimal
    Get
      Return _Sales
    End Get
  End Property


  <ALTALIOAttribute(PropertyType.OneToOne, "", 100, "Vare")>
  Public ReadOnly Property Article As Article
    Get
      ' Loaded from the cache on first read. Unlike ArticleAdditionLine, no IdChanged handler is
      ' attached.
      If mArticle Is Nothing Then
        mArticle = PELLANOR.Cache(Of Article).GetID(mArticleId)
      End If
      Return mArticle
    End Get
  End Property

#End Region  ' Properties

End Class
