' Private shared helpers of the partial RelayServer class that read the SQL database and return
' the results as text or bytes. Most open their own connection to Database.CurrentDatabase, run
' one or more fixed queries and format the rows as tab-separated fields with CRLF between rows.
' Numbers are written with the invariant culture and dates in the sortable "s" format, so the
' output does not depend on the server's locale. The hourly sales and turnover methods take their
' time window from OpeningHour.GetOpeningInterval and share the same ExcludeTurnover filters. No
' state is kept between calls beyond what the database holds.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Newtonsoft.Json
Imports RelayShared
Imports DRANEVEX.BusinessLogic
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports PELLANOR
Imports JSWC
Imports System.Text
Imports Newtonsoft.Json.Converters
Imports System.IO
Imports System.IO.Compression
Imports DRANEVEX.KeyValueStore


Partial Public Class RelayServer


    ''' <summary>
    ''' Rounds each midpoint (x.5) towards zero
    ''' </summary>
    Private Shared Function RoundMidpointTowardsZero(ByRef d As Decimal) As Decimal
        ' Truncate keeps the integer part, so the fractional part keeps the sign of d. Examples:
        ' 2.5 gives 2, 2.7 gives 3, and -2.5 gives -2. An exact half is never above 0.5 in
        ' magnitude, so it falls through to the truncated value.
        Dim tmp As Decimal = Decimal.Truncate(d)
        Dim fractionalPart As Decimal = d - tmp

        If ((fractionalPart) > 0.5 OrElse (fractionalPart) < -0.5) Then
            Return Decimal.Round(d, MidpointRounding.AwayFromZero)
        Else
            Return tmp
        End If
    End Function

    Private Shared Function GetChangeTrackingCurrentVersion() As Long
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            ' CHANGE_TRACKING_CURRENT_VERSION returns NULL when change tracking is not enabled on
            ' the database, and the Long cast does not accept that.
            Using cmd As New SqlCommand("Select CHANGE_TRACKING_CURRENT_VERSION()", cnn)
                cnn.Open()
                Return CType(cmd.ExecuteScalar, Long)
            End Using
        End Using
    End Function

    Private Shared Function GetChangeTrackingMinValidVersion(table As String) As Long
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            ' The table name is sent as a parameter and resolved to an object id on the server by
            ' object_id.
            Using cmd As New SqlCommand("Select CHANGE_TRACKING_MIN_VALID_VERSION(object_id(@Table))", cnn)
                cmd.Parameters.AddWithValue("Table", table)
                cnn.Open()
                Return CType(cmd.ExecuteScalar, Long)
            End Using
        End Using
    End Function

    Private Shared Function GetParkedOrdersList() As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            ' Only rows of order type 0 that have a non-empty reference are read, and line types
            ' from 2 upwards are left out. Grouping by reference and employee name yields one row
            ' per pair.
            Using cmd As New SqlCommand("Select reference, employees.Name, max(OrderLineDate), sum(GrossAmount) " &
                                        "from orders inner join orderlines on orders.orderid=orderlines.orderid " &
                                        "left join employees on employees.employeeid=orders.employeeid " &
                                        "where ordertype=0 and linetype<2 " &
                                        "and nullif(reference,'') is not null " &
                                        "group by reference, employees.Name", cnn)
                cnn.Open()

                Using dr As SqlDataReader = cmd.ExecuteReader
                    Dim parkedOrders As New Dictionary(Of String, Table)

                    Do While dr.Read
                        Dim pOrder As Table = Nothing

                        ' A reference handled by several employees arrives as several rows. They
                        ' are merged here by reference: the employee from the first row is kept,
                        ' the latest date wins and the amounts are added. Example: rows of 100 and
                        ' 50 for the same reference give one entry of 150.
                        If parkedOrders.TryGetValue(dr.GetString(0), pOrder) Then
                            If dr.GetDateTime(2) > pOrder.LastActivity Then
                                pOrder.LastActivity = dr.GetDateTime(2)
                            End If
                            pOrder.GrossAmount += dr.GetDecimal(3)
                        Else
                            pOrder = New Table
                            pOrder.Reference = dr.GetString(0)
                            pOrder.Employee = dr.GetString(1)
                            pOrder.LastActivity = dr.GetDateTime(2)
                            pOrder.GrossAmount = dr.GetDecimal(3)
                            parkedOrders.Add(pOrder.Reference, pOrder)
                        End If
                    Loop

                    Dim parkedOrdersList As New List(Of String)

                    For Each parkedOrder In parkedOrders.Values
                        parkedOrdersList.Add(parkedOrder.ToString())
                    Next

                    ' An empty result is returned as String.Empty rather than an empty joined
                    ' array, so callers can test for no parked orders.
                    If parkedOrdersList.Count = 0 Then
                        Return String.Empty
                    Else
                        Return Join(parkedOrdersList.ToArray, vbCrLf)
                    End If
                End Using
            End Using
        End Using
    End Function

    Private Shared Function GetArticle(articleNo As String) As Byte()
        Dim art As New DRANEVEX.Article(articleNo)

        ' An ID above zero is taken to mean the article number was found. Otherwise Nothing is
        ' returned.
        If art.ID > 0 Then
            Dim relArt As New Article With {.Id = art.ID, .ArticleNo = art.ArticleNo, .Name = art.Name, .Price = art.SalesPrice, .Description = art.Description, .AvailiableStock = art.AvailableStock}

            If Not art.Image Is Nothing Then
                Dim msImage As New MemoryStream
                art.Image.Save(msImage, Drawing.Imaging.ImageFormat.Jpeg)
                ' The image is stored in the XML as base64 JPEG text.
                relArt.Image = Convert.ToBase64String(msImage.ToArray)
                msImage.Dispose()
            End If

            ' A namespace list holding only the empty name stops XmlSerializer from adding the
            ' default xsi and xsd declarations to the root element.
            Dim ns As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
            Dim xs As New XmlSerializer(GetType(Article))

            Dim msArticle As New MemoryStream
            xs.Serialize(msArticle, relArt, ns)
            Return msArticle.ToArray
        Else
            Return Nothing
        End If
    End Function

    Private Shared Function GetArticleImage(articleNo As String) As Byte()
        Dim art As New DRANEVEX.Article(articleNo)

        If art.ID > 0 Then
            Dim msArticle As New MemoryStream
            ' Unlike GetArticle, this returns the raw JPEG bytes with no XML wrapper.
            art.Image.Save(msArticle, Drawing.Imaging.ImageFormat.Jpeg)
            Return msArticle.ToArray
        Else
            Return Nothing
        End If
    End Function

    Private Shared Function GetWebshopstatus() As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand
            Dim result As New List(Of String)

            Try
                cnn.Open()

                ' The first count is open web shop orders (order type 3, not fully delivered) that
                ' have no shipment row at all. The second query counts those that have at least
                ' one.
                cmd.CommandText = "Select count(orderid) from orders where Ordertype=3 And (AllDelivered Is null Or AllDelivered=0) And orderid Not In (Select orderid from ordershipments group by orderid)"
                ' ExecuteScalar gives the count, and it is converted to text for the tab-joined
                ' result.
                result.Add(CType(cmd.ExecuteScalar, String))

                cmd.CommandText = "Select count(orderid) from orders where Ordertype=3 And (AllDelivered Is null Or AllDelivered=0) And orderid In (Select orderid from ordershipments group by orderid)"
                result.Add(CType(cmd.ExecuteScalar, String))

                ' The database connection is closed before the web shop status call, so it is not
                ' held during that request.
                cnn.Close()

                ' The third field holds the web shop's order figure on success, its error message
                ' on failure, or a fixed text when the web shop is not activated. The field count
                ' is therefore always three.
                If WebShop.IsActivated Then
                    Dim sResult As WebShopStatus = WebShop.GetStatus

                    If sResult.OperationResult = WebShopStatus.Results.Ok Then
                        result.Add(sResult.Orders)
                    Else
                        result.Add(sResult.Message)
                    End If
                Else
                    result.Add("Webshop ikke aktivert")
                End If

                Return Join(result.ToArray, vbTab)
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Function

    Private Shared Function GetNegativeArticles() As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand

            Try
                cnn.Open()

                ' Stock is received quantity minus sold quantity, with a missing received row
                ' counted as 0. Example: received 3 and sold 5 gives -2, which is listed. Only
                ' stock-controlled articles below zero are returned. WITH (NOEXPAND) makes SQL
                ' Server read the indexed views' stored data instead of expanding their
                ' definitions.
                cmd.CommandText = "Select articleno, name, isnull(received.c,0)-isnull(sold.c,0) " &
                                  "from sold With (noexpand) " &
                                  "left join received With (noexpand) On sold.aid=received.aid " &
                                  "left join articles On articles.articleid=sold.aid " &
                                  "where stockcontrol=1 And isnull(received.c,0)-isnull(sold.c,0)<0"
                Dim dr = cmd.ExecuteReader

                Dim result As New List(Of String)

                Do While dr.Read
                    result.Add(dr.GetString(0) & vbTab & dr.GetString(1) & vbTab & dr.GetDecimal(2).ToString(NumberFormatInfo.InvariantInfo))
                Loop

                dr.Close()

                cnn.Close()

                Return Join(result.ToArray, vbCrLf)
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Function

    Private Shared Function GetMunicipalitySales(countyName As String, OrderType As OrderType) As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand
            cmd.Parameters.AddWithValue("OrderType", OrderType)

            Try
                cnn.Open()
                ' A blank or whitespace county name means all counties. Otherwise the county is
                ' added as a filter and as a second parameter.
                If String.IsNullOrWhiteSpace(countyName) Then
                    ' The inner join from the customer's mailing zip to PostalCodes leaves out
                    ' orders whose customer zip has no match. Orders are counted distinctly
                    ' because each order has many lines.
                    cmd.CommandText = "Select municipalityName, count(distinct orders.orderid), sum(grossamount) " &
                                      "from orderlines inner join orders On orderlines.orderid=orders.orderid " &
                                      "inner join customers On customers.customerid=orders.customerid " &
                                      "inner join PostalCodes On customers.mailingzip=postalcodes.postalcode " &
                                      "where linetype<2 And ordertype=@OrderType group by municipalityName"

                Else
                    cmd.CommandText = "Select municipalityName, count(distinct orders.orderid), sum(grossamount) " &
                                      "from orderlines inner join orders On orderlines.orderid=orders.orderid " &
                                      "inner join customers On customers.customerid=orders.customerid " &
                                      "inner join PostalCodes On customers.mailingzip=postalcodes.postalcode " &
                                      "where linetype<2 And ordertype=@OrderType And countyname=@countyname group by municipalityName"

                    cmd.Parameters.AddWithValue("countyname", countyName)
                End If

                Dim dr = cmd.ExecuteReader

                Dim result As New System.Text.StringBuilder

                ' The header is the enum value's converted name followed directly by "salg pr
                ' kommune", with no space between them.
                result.AppendLine(TypeDescriptor.GetConverter(GetType(OrderType)).ConvertToString(OrderType) & "salg pr kommune")

                Do While dr.Read
                    result.AppendLine(dr.GetString(0) & vbTab & dr.GetInt32(1) & vbTab & dr.GetDecimal(2).ToString(NumberFormatInfo.InvariantInfo))
                Loop

                dr.Close()

                cnn.Close()

                Return result.ToString()
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Function

    Private Shared Function GetHourSales(dt As Date) As String
        Dim openingInterval = OpeningHour.GetOpeningInterval(dt)
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand

            Try
                cnn.Open()
                ' Article, customer and template exclusions are tested as null or 0 because the
                ' left joins may find no row. Order types below 2 always count, and type 2 counts
                ' only when its template is not excluded. Rows are grouped by calendar day and
                ' hour. An interval crossing midnight therefore gives separate rows, for example
                ' hour 23 then hour 0, kept in time order by the ORDER BY.
                cmd.CommandText = "Select datepart(hour, orderlinedate), count(distinct orders.orderid), sum(grossamount) " &
                                  "from orderlines inner join orders On orderlines.orderid=orders.orderid " &
                                  "left join ordertemplates On orders.ordertemplateid=ordertemplates.ordertemplateid " &
                                  "left join articles On articles.articleid=orderlines.articleid " &
                                  "left join maingroups On maingroups.maingroupid=articles.maingroupid " &
                                  "left join customers On customers.customerid=orders.customerid " &
                                  "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 " &
                                  "and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
                                  "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
                                  "group by dateadd(dd,0,datediff(dd,0, orderlinedate)),datepart(hour, orderlinedate) " &
                                  "order by dateadd(dd,0,datediff(dd,0, orderlinedate)),datepart(hour, orderlinedate)"

                cmd.Parameters.AddWithValue("FromDateTime", openingInterval.Key)
                cmd.Parameters.AddWithValue("ToDateTime", openingInterval.Value)
                Dim dr = cmd.ExecuteReader

                Dim sb As New StringBuilder
                ' The first line echoes the interval start and end. Each following line is hour,
                ' order count, amount and a constant 0 as a fourth field.
                sb.AppendLine(openingInterval.Key.ToString("s") & vbTab & openingInterval.Value.ToString("s"))
                Do While dr.Read
                    sb.AppendLine(dr.GetInt32(0) & vbTab & dr.GetInt32(1) & vbTab & dr.GetDecimal(2).ToString(NumberFormatInfo.InvariantInfo) & vbTab & 0)
                Loop

                dr.Close()

                cnn.Close()

                Return sb.ToString
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Function

    Private Shared Function GetRegionSales(OrderType As OrderType) As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand

            Try
                cnn.Open()

                ' Totals per county use the same postal code join as the municipality report.
                ' Orders with unmatched zip codes are therefore left out.
                cmd.CommandText = "Select countyname, sum(grossamount) from orderlines inner join orders On orderlines.orderid=orders.orderid " &
                                  "inner join customers On customers.customerid=orders.customerid " &
                                  "inner join PostalCodes On customers.mailingzip=postalcodes.postalcode " &
                                  "where linetype<2 And ordertype=@OrderType group by countyname"

                ' The parameter is added after the command text, which is fine because it only has
                ' to exist before ExecuteReader.
                cmd.Parameters.AddWithValue("OrderType", OrderType)

                Dim dr = cmd.ExecuteReader

                Dim result As New System.Text.StringBuilder


                result.AppendLine(TypeDescriptor.GetConverter(GetType(OrderType)).ConvertToString(OrderType) & "salg fordelt pr fylke")
                Do While dr.Read
                    result.AppendLine(dr.GetString(0) & vbTab & dr.GetDecimal(1).ToString(NumberFormatInfo.InvariantInfo))
                Loop

                dr.Close()

                cnn.Close()

                Return result.ToString
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Function


    Private Shared Function GetSystemInfo() As String
        Dim result As New List(Of String)
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand()

            Try
                cnn.Open()

                ' This counts order type 2 orders that can be invoiced and have no invoice number
                ' yet. Their invoice date must be unset or before the start of tomorrow, since
                ' DATEADD(dd, DATEDIFF(dd, 0, GETDATE())+1, 0) is midnight tonight. They must also
                ' not be marked with zero invoices, and must not need a full delivery that is
                ' still missing.
                cmd.CommandText = "Select count(*) from orders left join ordertemplates On orders.ordertemplateid=ordertemplates.ordertemplateid where ordertype=2 And (canbeinvoiced Is null Or canbeinvoiced=1) And (InvoiceNo Is null Or InvoiceNo=0) And (invoicedate Is null Or invoicedate<DATEADD(dd, DATEDIFF(dd, 0, GETDATE())+1, 0)) And (NoOfInvoices Is null Or NoOfInvoices<>0) And (RequireFullDelivery Is null Or RequireFullDelivery=0 Or AllDelivered=1)"
                Dim toInvoice As Integer = cmd.ExecuteScalar

                ' This counts open purchase orders that are not fully received and whose delivery
                ' date has passed. Each must also have either a delivery date that differs from
                ' its order date or a confirmed delivery.
                cmd.CommandText = "Select count(*)  from purchaseorders where ordertype=0 And allrecieved=0 And (deliverydate<>orderdate Or confirmeddelivery=1) And deliverydate<getdate()"
                Dim toRecieve As Integer = cmd.ExecuteScalar

                ' Order type 1 rows with no invoice number and an invoice date more than 24 hours
                ' ago.
                cmd.CommandText = "Select count(*) from orders where ordertype=1 And invoiceno=0 And Invoicedate<dateadd(hh, -24, getdate())"
                Dim toLayaway As Integer = cmd.ExecuteScalar

                cmd.CommandText = "Select count(*) from orders where ordertype=0"
                Dim toClose As Integer = cmd.ExecuteScalar

                ' DATEADD(mm, DATEDIFF(mm, 0, GETDATE()), 0) is midnight on the first day of the
                ' current month. Only invoiced orders without a journal number from earlier months
                ' are counted.
                cmd.CommandText = "Select count(*) from orders where ordertype=2 And accountingjournalno=0 and invoiceno>0 And invoicedate<DATEADD(mm, DATEDIFF(mm, 0, GETDATE()), 0)"
                Dim invoicesExported As Integer = cmd.ExecuteScalar

                cmd.CommandText = "Select count(*) from selvifens where cashspecificationno>0 And accountingjournalno=0 And postingdate<DATEADD(mm, DATEDIFF(mm, 0, GETDATE()), 0)"
                Dim selvifensExported As Integer = cmd.ExecuteScalar

                ' The six counts go out in this fixed order as tab-separated fields, so a reader
                ' must rely on position.
                result.Add(toInvoice)
                result.Add(toRecieve)
                result.Add(toLayaway)
                result.Add(toClose)
                result.Add(invoicesExported)
                result.Add(selvifensExported)
            Catch ex As Exception
                Return Nothing
            End Try
            cnn.Close()
        End Using

        Return Join(result.ToArray, vbTab)
    End Function

    Private Shared Function GetOrdersReadyForJournal() As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand

            cnn.Open()

            ' Lists invoiced order type 2 orders that have no accounting journal number, one
            ' "invoiceNo<TAB>date" line each.
            cmd.CommandText = "Select InvoiceNo, InvoiceDate from Orders where InvoiceNo>0 And OrderType=2 And (AccountingJournalNo Is null Or AccountingJournalNo=0)"
            Dim dr As SqlDataReader = cmd.ExecuteReader

            Dim res As New List(Of String)

            Do While (dr.Read)
                res.Add(dr.GetInt32(0) & vbTab & dr.GetDateTime(1).ToString("s"))
            Loop

            dr.Close()

            If res.Count > 0 Then
                Return Join(res.ToArray, vbCrLf)
            Else
                Return String.Empty
            End If
        End Using
    End Function

    Private Shared Function GetSelvifensReadyForJournal() As String
        Using cnn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd = cnn.CreateCommand

            cnn.Open()

            ' Lists cash specifications with no journal number, each as number, timestamp and
            ' posting date.
            cmd.CommandText = "Select CashSpecificationNo, DateTime, PostingDate from Selvifens where CashSpecificationNo>0 And (AccountingJournalNo Is null Or AccountingJournalNo=0)"
            Dim dr As SqlDataReader = cmd.ExecuteReader

            Dim res As New List(Of String)

            Do While (dr.Read)
                res.Add(dr.GetInt32(0) & vbTab & dr.GetDateTime(1).ToString("s") & vbTab & dr.GetDateTime(2).ToString("s"))
            Loop

            dr.Close()

            cnn.Close()

            If res.Count > 0 Then
                Return Join(res.ToArray, vbCrLf)
            Else
                Return String.Empty
            End If
        End Using

    End Function

    Private Shared Function GetTurnover(DateToCheck As DateTime) As String

        ' Only the start of the opening interval is used. The window runs from opening time up to
        ' the moment given, not to closing time.
        Dim openingInterval = OpeningHour.GetOpeningInterval(DateToCheck)
        Dim cnn As New SqlConnection(Database.CurrentDatabase)
        Dim cmd = cnn.CreateCommand
        cmd.Parameters.AddWithValue("FromDateTime", openingInterval.Key)
        cmd.Parameters.AddWithValue("ToDateTime", DateToCheck)

        cnn.Open()
        ' The filters match GetHourSales. isnull turns the sum over no rows into 0, so the Decimal
        ' conversion of ExecuteScalar gets a number instead of NULL.
        cmd.CommandText = "Select isnull(sum(grossamount),0) from orderlines inner join orders On orderlines.orderid=orders.orderid " &
                                  "left join ordertemplates On orders.ordertemplateid=ordertemplates.ordertemplateid " &
                                  "left join articles On articles.articleid=orderlines.articleid " &
                                  "left join customers On customers.customerid=orders.customerid " &
                                  "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 " &
                                  "and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
                                  "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"

        Dim turnover As Decimal = cmd.ExecuteScalar
        cnn.Close()

        ' The label uses the current culture's weekday name and a 24-hour time. For example, 14:30
        ' on a Tuesday gives "Status pr " followed by that culture's name for Tuesday and 14:30,
        ' then a tab and the turnover.
        Return Join(New List(Of String) From {"Status pr " & DateToCheck.ToString("dddd HH:mm"), turnover.ToString(NumberFormatInfo.InvariantInfo)}.ToArray, vbTab)
    End Function

End Class
