' Produces tab- or line-separated turnover figures by summing order line gross amounts in SQL
' Server over the current opening interval and over calendar weeks, each figure paired with the
' same period 364 days earlier. GetStatistics and GetStatisticsOld both start from
' OpeningHour.GetOpeningInterval, compute ten sums and emit them in the same order followed by two
' text fields. GetStatistics sends its queries in batches and keeps its results in shared members
' of the class; six of them are refreshed only when the interval differs from the one stored in
' LastTime. GetArticleGroupStatistics splits the whole current opening interval by main group, one
' line per group.
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class RelayServer
    ''' <summary>
    ''' Runs four sums on every call: so far in the opening interval, the whole interval, the
    ''' current week, and so far in the interval 364 days back. Six slower-changing sums are
    ''' reloaded only when the interval has changed since the previous call. The result is twelve
    ''' tab-separated fields.
    ''' </summary>
    Private Shared Function GetStatistics(DateToCheck As Date) As String
        ' Key is used as the interval start and Value as its end in every query below.
        Dim OpenLastTime = OpeningHour.GetOpeningInterval(DateToCheck)
        ' Turns DayOfWeek into days since the week start, with Sunday moved from 0 to 7 first.
        ' With a Monday-first culture (FirstDayOfWeek = 1), a Wednesday gives 3 - 1 = 2 and a
        ' Sunday gives 7 - 1 = 6, so both land on that week's Monday.
        Dim weekday As Integer = DateToCheck.DayOfWeek
        If weekday = 0 Then weekday = 7
        If DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek > 0 Then weekday -= DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek
        ' Date drops the time of day, so the week starts at midnight.
        Dim ThisWeekStart = DateToCheck.Date.AddDays(-weekday)
        ' 364 days is exactly 52 weeks, so the comparison week starts on the same weekday one year
        ' back.
        Dim LastYearWeekStart = ThisWeekStart.AddDays(-364)
        Using conn As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As SqlCommand = conn.CreateCommand
                conn.Open()

                ' Each statement sums grossamount for order lines in a half-open range [from, to).
                ' Lines are left out when the article or customer has ExcludeTurnover set, or when
                ' linetype is 2 or more. Order type 2 counts only if its template is not excluded.
                ' isnull(...,0) makes an empty range return 0 instead of NULL, so GetDecimal can
                ' read it. The 's' format writes dates as sortable yyyy-MM-ddTHH:mm:ss literals.
                cmd.CommandText = String.Format("Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", OpenLastTime.Key, DateToCheck)
                cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", OpenLastTime.Key, OpenLastTime.Value)
                ' The current week runs from ThisWeekStart up to, but not including, ThisWeekStart
                ' plus 7 days.
                cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", ThisWeekStart, ThisWeekStart.AddDays(7))
                cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", OpenLastTime.Key.AddDays(-364), DateToCheck.AddDays(-364))

                ' Result sets come back in the order the statements were appended, so each
                ' NextResult/Read pair must stay aligned with the text built above.
                Using dr As SqlDataReader = cmd.ExecuteReader
                    'Øyeblikkelig omsetning
                    dr.Read()
                    Today = dr.GetDecimal(0)

                    dr.NextResult()
                    dr.Read()
                    TodayTotal = dr.GetDecimal(0)

                    dr.NextResult()
                    dr.Read()
                    ThisWeek = dr.GetDecimal(0)

                    dr.NextResult()
                    dr.Read()
                    LastYearSameWeekday = dr.GetDecimal(0)
                End Using

                ' Reloads only on the first call, while LastTime still holds a default key, or
                ' when the opening interval has moved. Otherwise the six values from the previous
                ' reload are reused unchanged.
                If LastTime.Key = Nothing OrElse LastTime.Key <> OpenLastTime.Key OrElse LastTime.Value <> OpenLastTime.Value Then
                    ' Six statements in this order: the whole interval 364 days back, last week,
                    ' last week a year back, this week a year back, next week, and next week a
                    ' year back.
                    cmd.CommandText = String.Format("Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", OpenLastTime.Key.AddDays(-364), OpenLastTime.Value.AddDays(-364))
                    cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", ThisWeekStart.AddDays(-7), ThisWeekStart)
                    cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", LastYearWeekStart.AddDays(-7), LastYearWeekStart)
                    cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", LastYearWeekStart, LastYearWeekStart.AddDays(7))
                    cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", ThisWeekStart.AddDays(7), ThisWeekStart.AddDays(14))
                    cmd.CommandText &= String.Format(";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>='{0:s}' and orderlinedate<'{1:s}' and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))", LastYearWeekStart.AddDays(7), LastYearWeekStart.AddDays(14))

                    ' Read order must match the six statements above, the same as for the first
                    ' batch.
                    Using ddr As SqlDataReader = cmd.ExecuteReader
                        'Utvikling i omsetning
                        ddr.Read()
                        LastYearSameWeekdayTotal = ddr.GetDecimal(0)

                        ddr.NextResult()
                        ddr.Read()
                        LastWeek = ddr.GetDecimal(0)

                        ddr.NextResult()
                        ddr.Read()
                        LastWeekLastYear = ddr.GetDecimal(0)

                        ddr.NextResult()
                        ddr.Read()
                        ThisWeekLastYear = ddr.GetDecimal(0)

                        ddr.NextResult()
                        ddr.Read()
                        NextWeek = ddr.GetDecimal(0)

                        ddr.NextResult()
                        ddr.Read()
                        NextWeekLastYear = ddr.GetDecimal(0)
                    End Using
                End If
            End Using
        End Using
        ' Runs only after both readers succeed, so a query that throws leaves LastTime unchanged
        ' and the next call retries the reload.
        LastTime = OpenLastTime

        Dim Items As New List(Of String)
        ' Field order pairs each figure with its last-year counterpart, except that the first four
        ' are today, today last year, interval total and interval total last year. The invariant
        ' culture always writes a dot as the decimal separator.
        Items.Add(Today.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastYearSameWeekday.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(TodayTotal.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastYearSameWeekdayTotal.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastWeek.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastWeekLastYear.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(ThisWeek.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(ThisWeekLastYear.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(NextWeek.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(NextWeekLastYear.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        ' Weekday names and times use the current culture; " til " is placed between the interval
        ' start and end.
        Items.Add(OpenLastTime.Key.ToString("dddd HH:mm") + " til " + OpenLastTime.Value.ToString("dddd HH:mm"))
        Items.Add("Registrert kontant, kreditt og parkert pr " + DateToCheck.ToShortTimeString)
        Return Join(Items.ToArray, vbTab)
    End Function
    ''' <summary>
    ''' Gives the same twelve-field layout as GetStatistics, but without batching or caching. It
    ''' runs ten scalar queries one after another on one command and reloads every sum on each call.
    ''' </summary>
    Private Shared Function GetStatisticsOld(DateToCheck As Date) As String
        Dim OpenLastTime = OpeningHour.GetOpeningInterval(DateToCheck)
        Dim conn As New SqlConnection(PELLANOR.Database.CurrentDatabase)
        Dim cmd As SqlCommand = conn.CreateCommand
        ' Parameters are later changed by index: 0 is FromDateTime and 1 is ToDateTime.
        cmd.Parameters.AddWithValue("FromDateTime", OpenLastTime.Key)
        cmd.Parameters.AddWithValue("ToDateTime", DateToCheck)
        conn.Open()
        ' Unlike GetStatistics, order type 1 is filtered on invoicedate and order type 2 on
        ' orderlinedate. Other order types are not counted at all.
        cmd.CommandText = "Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and ((ordertype=1 and invoicedate>=@FromDateTime and invoicedate<@ToDateTime) or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0) and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime))"
        ' ExecuteScalar returns an Object that is converted to Decimal on assignment; isnull keeps
        ' it from being DBNull.
        Dim Today As Decimal = cmd.ExecuteScalar
        cmd.Parameters(1).Value = OpenLastTime.Value
        Dim TodayTotal As Decimal = cmd.ExecuteScalar
        ' The order of these steps matters. After this pair, the next query changes only the end,
        ' so it reuses the start 364 days back and covers the whole interval a year earlier.
        cmd.Parameters(0).Value = OpenLastTime.Key.AddDays(-364)
        cmd.Parameters(1).Value = DateToCheck.AddDays(-364)
        Dim LastYearSameWeekday As Decimal = cmd.ExecuteScalar
        cmd.Parameters(1).Value = OpenLastTime.Value.AddDays(-364)
        Dim LastYearSameWeekdayTotal As Decimal = cmd.ExecuteScalar

        ' Same week-start calculation as in GetStatistics; with Monday first, a Sunday gives 7 - 1
        ' = 6 days back to Monday.
        Dim weekday As Integer = DateToCheck.DayOfWeek
        If weekday = 0 Then weekday = 7
        If DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek > 0 Then weekday -= DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek
        Dim ThisWeekStart = DateToCheck.Date.AddDays(-weekday)
        Dim LastYearWeekStart = ThisWeekStart.AddDays(-364)
        cmd.Parameters(0).Value = ThisWeekStart.AddDays(-7)
        cmd.Parameters(1).Value = ThisWeekStart
        Dim LastWeek As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = LastYearWeekStart.AddDays(-7)
        cmd.Parameters(1).Value = LastYearWeekStart
        Dim LastWeekLastYear As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = ThisWeekStart
        cmd.Parameters(1).Value = ThisWeekStart.AddDays(7)
        Dim ThisWeek As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = LastYearWeekStart
        cmd.Parameters(1).Value = LastYearWeekStart.AddDays(7)
        Dim ThisWeekLastYear As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = ThisWeekStart.AddDays(7)
        cmd.Parameters(1).Value = ThisWeekStart.AddDays(14)
        Dim NextWeek As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = LastYearWeekStart.AddDays(7)
        cmd.Parameters(1).Value = LastYearWeekStart.AddDays(14)
        Dim NextWeekLastYear As Decimal = cmd.ExecuteScalar
        conn.Close()

        Dim Items As New List(Of String)
        Items.Add(Today.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastYearSameWeekday.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(TodayTotal.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastYearSameWeekdayTotal.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastWeek.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(LastWeekLastYear.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(ThisWeek.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(ThisWeekLastYear.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(NextWeek.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(NextWeekLastYear.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        Items.Add(OpenLastTime.Key.ToString("dddd HH:mm") + " til " + OpenLastTime.Value.ToString("dddd HH:mm"))
        ' The last field is the only text that differs from GetStatistics' output.
        Items.Add("Status pr " + DateToCheck.ToString("dddd HH:mm"))
        Return Join(Items.ToArray, vbTab)
    End Function


    ''' <summary>
    ''' Returns the interval bounds as a first line, then one line per main group: id, name and
    ''' gross sum for the whole opening interval. Lines are separated by CRLF.
    ''' </summary>
    Private Shared Function GetArticleGroupStatistics(dt As Date) As String
        Dim OpenLastTime = OpeningHour.GetOpeningInterval(dt)
        Dim sb As New List(Of String)
        ' Both bounds are written in the sortable 's' format, separated by a tab.
        sb.Add(OpenLastTime.Key.ToString("s") & vbTab & OpenLastTime.Value.ToString("s"))
        Dim conn As New SqlConnection(PELLANOR.Database.CurrentDatabase)
        Dim cmd As SqlCommand = conn.CreateCommand
        cmd.Parameters.AddWithValue("FromDateTime", OpenLastTime.Key)
        cmd.Parameters.AddWithValue("ToDateTime", OpenLastTime.Value)
        conn.Open()
        ' The left join to maingroups keeps lines whose article has no main group; they group
        ' together under a NULL id. Unlike the totals, this sum has no isnull wrapper.
        cmd.CommandText = "Select maingroups.maingroupid, maingroups.name, sum(grossamount) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join maingroups on maingroups.maingroupid=articles.maingroupid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) group by maingroups.maingroupid, maingroups.name"
        Dim dr As SqlDataReader = cmd.ExecuteReader
        Do While dr.Read
            ' The NULL group is written with id 0 and the name (Blank).
            If dr.IsDBNull(0) Then
                sb.Add("0" & vbTab & "(Blank)" & vbTab & dr.GetDecimal(2).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
            Else
                ' Sums use the invariant culture so the decimal separator is always a dot.
                sb.Add(dr.GetInt32(0) & vbTab & dr.GetString(1) & vbTab & dr.GetDecimal(2).ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
            End If
        Loop
        dr.Close()
        conn.Close()
        Return Join(sb.ToArray, vbCrLf)
    End Function

End Class
