' Answers back-office queries against the store database and formats the results for a remote
' caller. Each database method opens its own SqlClient connection on Database.CurrentDatabase,
' runs fixed SQL, and returns rows as tab-separated fields joined with CRLF, with decimals written
' in invariant culture. Article lookups go through DRANEVEX.Article and return XML or JPEG bytes
' instead. GetHourSales and GetTurnover both take their time window from
' OpeningHour.GetOpeningInterval. Most methods rethrow database errors, but GetSystemInfo returns
' Nothing on failure.
Imports System.Xml.Serialization
Imports PELLANOR

Partial Public Class RelayServer
	''' <summary>
	''' Rounds to a whole number, but a fraction of exactly one half goes toward zero.
	''' Decimal.Truncate cuts toward zero, so the remainder has the same sign as d. For 2.5 the
	''' remainder is 0.5, which is not above the limit, so the result is 2. For -2.7 the remainder
	''' is -0.7, so rounding away from zero gives -3. The ByRef argument is only read, never
	''' changed.
	''' </summary>
	Private Shared Function RoundMidpointTowardsZero(ByRef d As Decimal) As Decimal
		Dim d_floor As Decimal = Decimal.Truncate(d)
		Dim d_remainder As Decimal = d - d_floor

		If (d_remainder > 0.5) OrElse (d_remainder < -0.5) Then
			Return Math.Round(d, MidpointRounding.AwayFromZero)
		Else
			Return d_floor
		End If
	End Function
	''' <summary>
	''' Returns SQL Server's current change tracking version for the whole database, converted
	''' implicitly from the scalar result.
	''' </summary>
	Private Shared Function GetChangeTrackingCurrentVersion() As Int64
		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Using Command As New SqlClient.SqlCommand("Select CHANGE_TRACKING_CURRENT_VERSION()", SqlConnection)
				SqlConnection.Open()
				Return Command.ExecuteScalar
			End Using
		End Using
	End Function
	''' <summary>
	''' Resolves the table name through object_id on the server and returns the lowest change
	''' tracking version still valid for that table. The name is passed as a parameter rather than
	''' pasted into the SQL.
	''' </summary>
	Private Shared Function GetChangeTrackingMinValidVersion(ByVal table As String) As Int64
		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Using Command As New SqlClient.SqlCommand("Select CHANGE_TRACKING_MIN_VALID_VERSION(object_id(@Table))", SqlConnection)
				Command.Parameters.AddWithValue("Table", table)
				SqlConnection.Open()
				Return Command.ExecuteScalar
			End Using
		End Using
	End Function

	''' <summary>
	''' Lists parked orders (ordertype 0) that have a non-blank reference, summing lines with
	''' linetype below 2.
	''' </summary>
	Private Shared Function GetParkedOrdersList() As String
		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Using Command As New SqlClient.SqlCommand("Select reference, employees.Name, max(OrderLineDate), sum(GrossAmount) from orders inner join orderlines on orders.orderid=orderlines.orderid left join employees on employees.employeeid=orders.employeeid where ordertype=0 and linetype<2 and nullif(reference,'') is not null group by reference, employees.Name", SqlConnection)
				SqlConnection.Open()
				Using Reader As SqlClient.SqlDataReader = Command.ExecuteReader
					Dim Tables As New Dictionary(Of String, Table)
					While Reader.Read
						Dim Table As Table
						' The query groups by reference and employee name, so one reference can
						' come back on several rows. They are merged here by reference: the latest
						' date wins, amounts add up, and the employee comes from whichever row is
						' read first. For example, rows (A, 10:00, 100) and (B, 11:00, 50) for the
						' same reference become one entry: A, 11:00, 150.
						If Tables.TryGetValue(Reader.GetString(0), Table) Then
							If Reader.GetDateTime(2) > Table.LastActivity Then
								Table.LastActivity = Reader.GetDateTime(2)
							End If
							Table.GrossAmount += Reader.GetDecimal(3)
						Else
							Table = New Table
							Table.Reference = Reader.GetString(0)
							Table.Employee = Reader.GetString(1)
							Table.LastActivity = Reader.GetDateTime(2)
							Table.GrossAmount = Reader.GetDecimal(3)
							Tables.Add(Table.Reference, Table)
						End If
					End While
					Dim l As New List(Of String)
					For Each Table In Tables.Values
						l.Add(Table.ToString)
					Next
					' Returns an empty string when no parked order has a reference.
					If l.Count = 0 Then
						Return String.Empty
					Else
						Return Join(l.ToArray, vbCrLf)
					End If
				End Using
			End Using
		End Using
	End Function
	''' <summary>
	''' ID above zero means the article number was found. Matching fields are then copied into the
	''' separate serializable Article type.
	''' </summary>
	Private Shared Function GetArticle(ByVal articleNo As String) As Byte()
		Dim cArticle As New DRANEVEX.Article(articleNo)
		If cArticle.ID > 0 Then
			Dim Article As New Article
			Article.Id = cArticle.ID
			Article.ArticleNo = cArticle.ArticleNo
			Article.Name = cArticle.Name
			Article.Price = cArticle.SalesPrice
			Article.Description = cArticle.Description
			Article.AvailiableStock = cArticle.AvailableStock
			' The image is stored as a JPEG encoded in Base64 so it can travel as XML text.
			If cArticle.Image IsNot Nothing Then
				Dim sOut As New IO.MemoryStream
				cArticle.Image.Save(sOut, Drawing.Imaging.ImageFormat.Jpeg)
				Article.Image = Convert.ToBase64String(sOut.ToArray)
				sOut.Dispose()
			End If
			' Mapping the empty prefix to the empty namespace stops the serializer from writing
			' the default xsi and xsd namespace declarations on the root element.
			Dim ns As New XmlSerializerNamespaces()
			ns.Add(String.Empty, String.Empty)
			Dim xs As New XmlSerializer(GetType(Article))
			Dim sOut2 As New IO.MemoryStream
			xs.Serialize(sOut2, Article, ns)
			Return sOut2.ToArray
		Else
			' Nothing signals an unknown article number.
			Return Nothing
		End If
	End Function
	''' <summary>
	''' Returns only the raw JPEG bytes. It gives Nothing both for an unknown article and for an
	''' article without an image, so the caller cannot tell these apart.
	''' </summary>
	Private Shared Function GetArticleImage(ByVal articleNo As String) As Byte()
		Dim Article As New DRANEVEX.Article(articleNo)
		If Article.ID > 0 AndAlso Article.Image IsNot Nothing Then
			Dim sOut As New IO.MemoryStream
			Article.Image.Save(sOut, Drawing.Imaging.ImageFormat.Jpeg)
			Return sOut.ToArray
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns three tab-separated fields about webshop orders (ordertype 3) that are not fully
	''' delivered. The first counts those with no shipment row, the second those with at least one
	''' shipment, and the third is the webshop's own order status or error message.
	''' </summary>
	Private Shared Function GetWebshopstatus() As String

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			Dim l As New List(Of String)
			Try
				SqlConnection.Open()
				SqlCommand.CommandText = "Select count(orderid) from orders where Ordertype=3 And (AllDelivered Is null Or AllDelivered=0) And orderid Not In (Select orderid from ordershipments group by orderid)"
				l.Add(SqlCommand.ExecuteScalar)
				SqlCommand.CommandText = "Select count(orderid) from orders where Ordertype=3 And (AllDelivered Is null Or AllDelivered=0) And orderid In (Select orderid from ordershipments group by orderid)"
				l.Add(SqlCommand.ExecuteScalar)
				' The connection is closed before WebShop.GetStatus runs, so it is not held open
				' during that call.
				SqlConnection.Close()

				If WebShop.IsActivated Then
					Dim Status As WebShopStatus = WebShop.GetStatus
					If Status.OperationResult = 0 Then
						l.Add(Status.Orders)
					Else
						l.Add(Status.Message)
					End If
				Else
					l.Add("Webshop ikke aktivert")
				End If
				Return Join(l.ToArray, vbTab)
			Catch ex As Exception
				Throw
			End Try

		End Using

	End Function
	''' <summary>
	''' Lists stock-controlled articles whose balance is negative, one line per article: number,
	''' name and quantity.
	''' </summary>
	Private Shared Function GetNegativeArticles() As String

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			Try

				SqlConnection.Open()
				' The sold and received views are read WITH (NOEXPAND) so their indexes are used
				' directly. A missing received row counts as zero: an article sold 5 times and
				' never received gives 0 - 5 = -5 and is listed. Since the query starts from sold,
				' articles with no sales never appear.
				SqlCommand.CommandText = "Select articleno, name, isnull(received.c,0)-isnull(sold.c,0) from sold With (noexpand) left join received With (noexpand) On sold.aid=received.aid left join articles On articles.articleid=sold.aid where stockcontrol=1 And isnull(received.c,0)-isnull(sold.c,0)<0"
				Dim Reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
				Dim List As New List(Of String)
				While Reader.Read
					List.Add(Reader.GetString(0) & vbTab & Reader.GetString(1) & vbTab & Reader.GetDecimal(2).ToString(Globalization.NumberFormatInfo.InvariantInfo))
				End While
				Reader.Close()
				SqlConnection.Close()

				Return Join(List.ToArray, vbCrLf)

			Catch ex As Exception
				Throw
			End Try

		End Using

	End Function
	''' <summary>
	''' Sums sales per municipality for one order type. Customers are matched through their mailing
	''' zip, so customers whose zip is missing from PostalCodes drop out because of the inner join.
	''' </summary>
	Private Shared Function GetMunicipalitySales(ByVal countyName As String, ByVal OrderType As OrderType) As String

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			SqlCommand.Parameters.AddWithValue("OrderType", OrderType)
			Try
				SqlConnection.Open()
				' A blank or whitespace county name means all counties. Otherwise a second
				' parameter filters on the county.
				If String.IsNullOrWhiteSpace(countyName) Then
					SqlCommand.CommandText = "Select municipalityName, count(distinct orders.orderid), sum(grossamount) from orderlines inner join orders On orderlines.orderid=orders.orderid inner join customers On customers.customerid=orders.customerid inner join PostalCodes On customers.mailingzip=postalcodes.postalcode where linetype<2 And ordertype=@OrderType group by municipalityName"
				Else
					SqlCommand.CommandText = "Select municipalityName, count(distinct orders.orderid), sum(grossamount) from orderlines inner join orders On orderlines.orderid=orders.orderid inner join customers On customers.customerid=orders.customerid inner join PostalCodes On customers.mailingzip=postalcodes.postalcode where linetype<2 And ordertype=@OrderType And countyname=@countyname group by municipalityName"
					SqlCommand.Parameters.AddWithValue("countyname", countyName)
				End If
				Dim Reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
				Dim Response As New Text.StringBuilder
				' The header line is the order type's converter text followed by a fixed suffix.
				' Each data row then holds municipality, number of distinct orders and gross sum.
				Response.AppendLine(System.ComponentModel.TypeDescriptor.GetConverter(GetType(OrderType)).ConvertToString(OrderType) & "salg pr kommune")
				While Reader.Read
					Response.AppendLine(Reader.GetString(0) & vbTab & Reader.GetInt32(1) & vbTab & Reader.GetDecimal(2).ToString(Globalization.NumberFormatInfo.InvariantInfo))
				End While
				Reader.Close()
				SqlConnection.Close()

				Return Response.ToString

			Catch ex As Exception
				Throw
			End Try

		End Using

	End Function
	''' <summary>
	''' Reports sales per hour within the opening interval that contains dt. The first line holds
	''' the interval bounds in sortable ISO format.
	''' </summary>
	Private Shared Function GetHourSales(ByVal dt As Date) As String

		Dim Interval As KeyValuePair(Of Date, Date) = OpeningHour.GetOpeningInterval(dt)

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			Try
				SqlConnection.Open()

				' Rows are grouped and sorted by calendar day first, then by hour. An interval
				' from 22:00 to 02:00 therefore yields hours 22, 23, 0, 1 in that order. Order
				' types below 2 always count, while type 2 counts only when its template is not
				' flagged ExcludeTurnover. Any article, customer or template flag that is null,
				' through a left join, also counts as not excluded.
				SqlCommand.CommandText = "Select datepart(hour, orderlinedate), count(distinct orders.orderid), sum(grossamount) from orderlines inner join orders On orderlines.orderid=orders.orderid left join ordertemplates On orders.ordertemplateid=ordertemplates.ordertemplateid left join articles On articles.articleid=orderlines.articleid left join maingroups On maingroups.maingroupid=articles.maingroupid left join customers On customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) group by dateadd(dd,0,datediff(dd,0, orderlinedate)),datepart(hour, orderlinedate) order by dateadd(dd,0,datediff(dd,0, orderlinedate)),datepart(hour, orderlinedate)"
				SqlCommand.Parameters.AddWithValue("FromDateTime", Interval.Key)
				SqlCommand.Parameters.AddWithValue("ToDateTime", Interval.Value)
				Dim Reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
				Dim Response As New Text.StringBuilder
				Response.AppendLine(Interval.Key.ToString("s") & vbTab & Interval.Value.ToString("s"))
				While Reader.Read
					' The fourth column is always written as 0.
					Response.AppendLine(Reader.GetInt32(0) & vbTab & Reader.GetInt32(1) & vbTab & Reader.GetDecimal(2).ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & 0)
				End While
				Reader.Close()
				SqlConnection.Close()

				Return Response.ToString

			Catch ex As Exception
				Throw
			End Try

		End Using

	End Function
	''' <summary>
	''' Like GetMunicipalitySales but grouped by county, with no order count and no county filter.
	''' </summary>
	Private Shared Function GetRegionSales(ByVal OrderType As OrderType) As String

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			Try

				SqlConnection.Open()
				SqlCommand.CommandText = "Select countyname, sum(grossamount) from orderlines inner join orders On orderlines.orderid=orders.orderid inner join customers On customers.customerid=orders.customerid inner join PostalCodes On customers.mailingzip=postalcodes.postalcode where linetype<2 And ordertype=@OrderType group by countyname"
				SqlCommand.Parameters.AddWithValue("OrderType", OrderType)
				Dim Reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
				Dim Response As New Text.StringBuilder
				Response.AppendLine(System.ComponentModel.TypeDescriptor.GetConverter(GetType(OrderType)).ConvertToString(OrderType) & "salg fordelt pr fylke")
				While Reader.Read
					Response.AppendLine(Reader.GetString(0) & vbTab & Reader.GetDecimal(1).ToString(Globalization.NumberFormatInfo.InvariantInfo))
				End While
				Reader.Close()
				SqlConnection.Close()

				Return Response.ToString

			Catch ex As Exception
				Throw
			End Try

		End Using

	End Function

	''' <summary>
	''' Returns six counts in a fixed tab-separated order: invoiceable orders, overdue purchase
	''' orders, type-1 orders left uninvoiced for over 24 hours, parked orders, invoiced orders not
	''' yet journaled from before this month, and selvifens not yet journaled from before this
	''' month.
	''' </summary>
	Private Shared Function GetSystemInfo() As String

		Dim l As New List(Of String)
		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			Try
				SqlConnection.Open()
				' DATEADD(dd, DATEDIFF(dd, 0, GETDATE())+1, 0) is midnight at the start of
				' tomorrow, so any invoice date up to the end of today qualifies. Run on 15 March
				' at 14:00, the cutoff is 16 March 00:00.
				SqlCommand.CommandText = "Select count(*) from orders left join ordertemplates On orders.ordertemplateid=ordertemplates.ordertemplateid where ordertype=2 And (canbeinvoiced Is null Or canbeinvoiced=1) And (InvoiceNo Is null Or InvoiceNo=0) And (invoicedate Is null Or invoicedate<DATEADD(dd, DATEDIFF(dd, 0, GETDATE())+1, 0)) And (NoOfInvoices Is null Or NoOfInvoices<>0) And (RequireFullDelivery Is null Or RequireFullDelivery=0 Or AllDelivered=1)"
				Dim CanBeInvoiced As Integer = SqlCommand.ExecuteScalar

				SqlCommand.CommandText = "Select count(*)  from purchaseorders where ordertype=0 And allrecieved=0 And (deliverydate<>orderdate Or confirmeddelivery=1) And deliverydate<getdate()"
				Dim OutstandingPurchase As Integer = SqlCommand.ExecuteScalar

				SqlCommand.CommandText = "Select count(*) from orders where ordertype=1 And invoiceno=0 And Invoicedate<dateadd(hh, -24, getdate())"
				Dim NoInvoice As Integer = SqlCommand.ExecuteScalar

				SqlCommand.CommandText = "Select count(*) from orders where ordertype=0"
				Dim ParkedOrders As Integer = SqlCommand.ExecuteScalar

				' DATEADD(mm, DATEDIFF(mm, 0, GETDATE()), 0) is the first day of the current month
				' at midnight. On 15 March, only invoices dated before 1 March count.
				SqlCommand.CommandText = "Select count(*) from orders where ordertype=2 And accountingjournalno=0 and invoiceno>0 And invoicedate<DATEADD(mm, DATEDIFF(mm, 0, GETDATE()), 0)"
				Dim OldOrdersUnbooked As Integer = SqlCommand.ExecuteScalar

				SqlCommand.CommandText = "Select count(*) from selvifens where cashspecificationno>0 And accountingjournalno=0 And postingdate<DATEADD(mm, DATEDIFF(mm, 0, GETDATE()), 0)"
				Dim OldSelvifensUnbooked As Integer = SqlCommand.ExecuteScalar

				l.Add(CanBeInvoiced)
				l.Add(OutstandingPurchase)
				l.Add(NoInvoice)
				l.Add(ParkedOrders)
				l.Add(OldOrdersUnbooked)
				l.Add(OldSelvifensUnbooked)
			Catch ex As Exception
				' Any failure drops every count and returns Nothing rather than a partial list.
				Return Nothing
			End Try

			SqlConnection.Close()
		End Using

		Return Join(l.ToArray, vbTab)

	End Function
	''' <summary>
	''' Lists invoiced type-2 orders with no journal number as invoice number and ISO date. Unlike
	''' the count in GetSystemInfo, there is no month cutoff here, and a null journal number also
	''' qualifies. Returns an empty string when none qualify.
	''' </summary>
	Private Shared Function GetOrdersReadyForJournal() As String

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			SqlConnection.Open()

			SqlCommand.CommandText = "Select InvoiceNo, InvoiceDate from Orders where InvoiceNo>0 And OrderType=2 And (AccountingJournalNo Is null Or AccountingJournalNo=0)"
			Dim Reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
			Dim l As New List(Of String)
			While Reader.Read
				l.Add(Reader.GetInt32(0) & vbTab & Reader.GetDateTime(1).ToString("s"))
			End While
			Reader.Close()

			If l.Count > 0 Then
				Return Join(l.ToArray, vbCrLf)
			Else
				Return String.Empty
			End If
		End Using

	End Function
	''' <summary>
	''' Lists selvifens with a cash specification but no journal number. Each line holds the
	''' number, its timestamp and its posting date, both in ISO format, and the result is empty when
	''' none qualify.
	''' </summary>
	Private Shared Function GetSelvifensReadyForJournal() As String

		Using SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
			Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand
			SqlConnection.Open()

			SqlCommand.CommandText = "Select CashSpecificationNo, DateTime, PostingDate from Selvifens where CashSpecificationNo>0 And (AccountingJournalNo Is null Or AccountingJournalNo=0)"
			Dim Reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
			Dim l As New List(Of String)
			While Reader.Read
				l.Add(Reader.GetInt32(0) & vbTab & Reader.GetDateTime(1).ToString("s") & vbTab & Reader.GetDateTime(2).ToString("s"))
			End While
			Reader.Close()
			SqlConnection.Close()

			If l.Count > 0 Then
				Return Join(l.ToArray, vbCrLf)
			Else
				Return String.Empty
			End If
		End Using


	End Function

	''' <summary>
	''' Gives the turnover from the start of the current opening interval up to DateToCheck itself,
	''' not to the interval's end. For Tuesday 14:30 with opening at 09:00, it covers lines from
	''' 09:00 up to but not including 14:30. The exclusion rules match GetHourSales, and isnull
	''' makes the total 0 when there are no lines.
	''' </summary>
	Private Shared Function GetTurnover(ByVal DateToCheck As Date) As String

		Dim Interval As KeyValuePair(Of Date, Date) = OpeningHour.GetOpeningInterval(DateToCheck)
		Dim SqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
		Dim SqlCommand As SqlClient.SqlCommand = SqlConnection.CreateCommand

		SqlCommand.Parameters.AddWithValue("FromDateTime", Interval.Key)
		SqlCommand.Parameters.AddWithValue("ToDateTime", DateToCheck)
		SqlConnection.Open()
		SqlCommand.CommandText = "Select isnull(sum(grossamount),0) from orderlines inner join orders On orderlines.orderid=orders.orderid left join ordertemplates On orders.ordertemplateid=ordertemplates.ordertemplateid left join articles On articles.articleid=orderlines.articleid left join customers On customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
		Dim TotalTurnover As Decimal = SqlCommand.ExecuteScalar

		SqlConnection.Close()

		Dim l As New List(Of String)
		' The label uses the current culture's weekday name and 24-hour time, while the amount
		' uses invariant formatting.
		l.Add("Status pr " & DateToCheck.ToString("dddd HH:mm"))
		l.Add(TotalTurnover.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		Return Join(l.ToArray, vbTab)

	End Function

End Class
