' Computes, for each stock-controlled article, how long goods stay in stock up to a given date. It
' runs one aggregate SQL query and turns each result row into a read-only ArticleAnalysis. GetInfo
' picks one of several query texts based on the location filter, optionally adds a positive-stock
' condition, binds the date parameters and reads the rows into a SmartList. It raises the shared
' Status event before the query runs and again before the rows are read. Each object gets its
' values through the constructor and loads its Article lazily from the cache on first access.
Imports PELLANOR
Imports System.Data
Imports System.Data.SqlClient

<ALTALIOClassAttribute("ArticleNo,ArticleName,FirstInDate,LastOutDate,AverageStock,AverageDaysInStock,Stock,Sales", "", "Vareanalyse", "Vareanalyser")> _
Public Class ArticleAnalysis
	Inherits ObjectBase

	''' <summary>
	''' Shared, so handlers are attached to the class rather than to an instance, and they receive
	''' the progress texts of every GetInfo call.
	''' </summary>
	Public Shared Event Status(ByVal text As String)  ' Used to report progress

	''' <summary>
	''' Kept so the Article property can look the article up on demand; mArticle stays Nothing until
	''' that first access.
	''' </summary>
	Private mArticleId As Integer
	Private mArticle As Article

	''' <summary>
	''' Only purchases and invoices dated strictly before dateTime count, and only articles whose
	''' first purchase is before inCutOffDate are returned. A Nothing or empty locationIds applies
	''' no location filter, and a 0 in the list stands for lines with no location.
	''' </summary>
	Public Shared Function GetInfo(ByVal dateTime As Date, ByVal includeNagativeStock As Boolean, ByVal inCutOffDate As Date?, ByVal locationIds As List(Of Integer)) As SmartList(Of ArticleAnalysis)
		RaiseEvent Status("Beregner liggetid på SQL server...")

		Dim ls As New SmartList(Of ArticleAnalysis)

		Using sqlCon As New SqlConnection(Database.CurrentDatabase)
			' The inner union turns each purchase line into a dated row with a purchase count and
			' each qualifying invoiced order line into a dated row with a sales count. Grouping by
			' article then weights each net quantity by the days from its date to @dateTime.
			' Example: 10 bought 30 days earlier and 4 sold 10 days earlier give 10*30-4*10=260
			' quantity-days. So avgStock is 260 over the 30 days since first purchase, avgDays is
			' 260/4=65 and the stock column is 10-4=6.
			Using sqlCmd As New SqlCommand("select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join " & _
																			"(select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from " & _
																			"(select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid " & _
																			"where firstIn<@cutOff and stockControl=1", sqlCon)

				' An empty list matches none of the branches below and keeps the unfiltered
				' default text set above.
				If locationIds IsNot Nothing Then
					' A lone 0 restricts both purchase and sales lines to those whose location is
					' null.
					If locationIds.Count = 1 AndAlso locationIds(0) = 0 Then
						sqlCmd.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join " & _
																			"(select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from " & _
																			"(select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where locationid is null and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.locationid is null and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid " & _
																			"where firstIn<@cutOff and stockControl=1"
					ElseIf locationIds.Count = 1 Then
						' A single real location is bound as a parameter and applied to both
						' halves of the union.
						sqlCmd.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join " & _
																			"(select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from " & _
																			"(select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where locationid=@locationid and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.locationid=@locationid and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid " & _
																			"where firstIn<@cutOff and stockControl=1"
						sqlCmd.Parameters.AddWithValue("locationid", locationIds(0))
					ElseIf locationIds.Count > 1 Then
						' When 0 is mixed with real ids, lines with a null location are included
						' along with the listed ids. 0 is left out of the IN list because the null
						' test already covers it.
						If locationIds.Contains(0) Then
							' The IN list is built from Integer values and inlined as text instead
							' of being bound as parameters.
							Dim where As String = Join((From l In locationIds Where l > 0 Select CStr(l)).ToArray, ",")
							sqlCmd.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join " & _
																			"(select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from " & _
																			"(select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where (locationid is null or locationid in (" & where & ")) and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where (orderlines.locationid is null or orderlines.locationid in (" & where & ")) and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid " & _
																			"where firstIn<@cutOff and stockControl=1"
						Else
							' Without 0, every id goes into the IN list unchanged, so lines with
							' no location are excluded.
							Dim where As String = Join((From l In locationIds Select CStr(l)).ToArray, ",")
							sqlCmd.CommandText = "select articles.articleid, articleNo, name, firstIn, lastOut, avgStock, avgDays, purchase-sales, sales from articles inner join " & _
																			"(select articleid, sum((Purchase-Sales)*datediff(d,datetime,@dateTime))/datediff(d,min(purchasedate),@dateTime) as avgStock, min(purchasedate) as firstIn, max(salesDate) as lastOut, sum(purchase) as purchase, sum(sales) as sales, sum((purchase-sales)*datediff(d,datetime,@dateTime))/nullif(sum(sales),0) as avgDays from " & _
																			"(select articleid, purchasedate as datetime, count as purchase, 0 as sales, purchasedate, null as salesDate from purchaseorderlines where locationid in (" & where & ") and linetype=2 and purchasedate<@datetime union all select articleid, invoicedate, 0, count, null, invoicedate from orderlines inner join orders on orderlines.orderid=orders.orderid where orderlines.locationid in (" & where & ") and invoicedate<@datetime and (orders.ordertype=1 or orders.ordertype=3 or (orders.ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3)) as a group by articleid) as a on articles.articleid=a.articleid " & _
																			"where firstIn<@cutOff and stockControl=1"
						End If
					End If
				End If

				' This must run after the branch above, because every query text ends with its
				' outer where clause and this condition is appended to it. It drops articles whose
				' net stock (purchase minus sales) is zero or negative.
				If includeNagativeStock = False Then
					sqlCmd.CommandText &= " and purchase-sales>0"
				End If
				sqlCmd.Parameters.AddWithValue("dateTime", dateTime)
				sqlCmd.Parameters.AddWithValue("CutOff", inCutOffDate)
				sqlCon.Open()
				Using sqlRead As SqlDataReader = sqlCmd.ExecuteReader
					RaiseEvent Status("Legger til varer i listen...")
					While sqlRead.Read
						Dim articleId As Integer = sqlRead.GetInt32(0)
						Dim articleNo As String = sqlRead.GetString(1)
						Dim articleName As String = sqlRead.GetString(2)
						' lastOut is null when the article has no sales rows before the date,
						' because max over only null salesDate values is null.
						Dim firstIn As Date? : If sqlRead.IsDBNull(3) Then firstIn = Nothing Else firstIn = sqlRead.GetDateTime(3)
						Dim lastOut As Date? : If sqlRead.IsDBNull(4) Then lastOut = Nothing Else lastOut = sqlRead.GetDateTime(4)
						Dim averageStock As Decimal = sqlRead.GetDecimal(5)
						' Null when total sales is zero, since nullif turns that divisor into null
						' instead of dividing by it.
						Dim averageDaysInStock As Decimal? : If sqlRead.IsDBNull(6) Then averageDaysInStock = Nothing Else averageDaysInStock = sqlRead.GetDecimal(6)

						' Columns 7 and 8 are the net stock (purchase minus sales) and the total
						' sales quantity.
						Dim aa As New ArticleAnalysis(articleId, articleNo, articleName, firstIn, lastOut, averageStock, averageDaysInStock, sqlRead.GetDecimal(7), sqlRead.GetDecimal(8))
						ls.Add(aa)
					End While
				End Using
			End Using
		End Using

		Return ls
	End Function

	''' <summary>
	''' Only stores the values; GetInfo is the code here that creates these objects, one per result
	''' row.
	''' </summary>
	Public Sub New(ByVal articleId As Integer, ByVal articleNo As String, ByVal articleName As String, ByVal firstInDate As Date?, ByVal lastOutDate As Date?, ByVal averageStock As Decimal, averageDaysInStock As Decimal?, ByVal stock As Decimal, ByVal sales As Decimal)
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

	''' <summary>
	''' These are read-only auto-properties whose backing fields are assigned directly in the
	''' constructor.
	''' </summary>
	<ALTALIOAttribute(PropertyType.VarChar, "", 70, "Varenummer")> _
	Public ReadOnly Property ArticleNo As String

	<ALTALIOAttribute(PropertyType.VarChar, "", 180, "Varenavn")> _
	Public ReadOnly Property ArticleName As String

	<ALTALIOAttribute(PropertyType.VarChar, "g", 100, "Første kjøp")> _
	Public ReadOnly Property FirstInDate As Date?

	<ALTALIOAttribute(PropertyType.VarChar, "g", 100, "Siste salg")> _
	Public ReadOnly Property LastOutDate As Date?

	<ALTALIOAttribute(PropertyType.VarChar, "n", 100, "Snittlager")> _
	Public ReadOnly Property AverageStock As Decimal

	<ALTALIOAttribute(PropertyType.VarChar, "n", 100, "Liggetid")> _
	Public ReadOnly Property AverageDaysInStock As Decimal?

	<ALTALIOAttribute(PropertyType.VarChar, "n", 100, "Saldo")> _
	Public ReadOnly Property Stock As Decimal

	<ALTALIOAttribute(PropertyType.VarChar, "n", 100, "Salg")> _
	Public ReadOnly Property Sales As Decimal

	<ALTALIOAttribute(PropertyType.AltalioClass, "", 100, "Vare")> _
	Public ReadOnly Property Article As Article
		Get
			' The first access fetches the article from the cache by id; later accesses return the
			' stored reference.
			If mArticle Is Nothing Then mArticle = Cache(Of Article).GetID(mArticleId)
			Return mArticle
		End Get
	End Property

	''' <summary>
	''' A row of the analysis is computed by GetInfo and has no table of its own: there is nothing to
	''' fetch, save or delete.
	''' </summary>
	Public Sub New()
	End Sub

	Protected Overrides Sub InitMe()
	End Sub

	Protected Overrides Sub ClearMe()
	End Sub

	Protected Overrides Sub DeleteMe()
	End Sub

	Protected Overrides Sub SaveMe()
	End Sub

	Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
		Return False
	End Function

End Class
