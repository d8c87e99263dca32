' Computes point-of-sale turnover from the order tables and returns it as text. The text is either
' tab-separated fields on one line for the period and week comparisons, or CRLF-separated lines of
' tab-separated fields for the breakdowns by main group and employee. Every method first asks
' OpeningHour.GetOpeningInterval for the opening period that contains the given time, and uses its
' Key and Value as the half-open start and end of that period. Year-earlier figures shift dates
' back 364 days, exactly 52 weeks, so they fall on the same weekday. GetStatistics keeps its
' results in shared fields and reuses the slower-changing ones for as long as the opening interval
' stays the same between calls.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class RelayServer
    ''' <summary>
    ''' Opening interval used by the previous GetStatistics call. Its default Key is
    ''' Date.MinValue, so the first call always runs both query batches.
    ''' </summary>
    Private Shared LastTime As KeyValuePair(Of Date, Date)
    ''' <summary>
    ''' Figures written by GetStatistics and kept between calls. Today, TodayTotal, ThisWeek and
    ''' LastYearSameWeekday are refreshed on every call; the remaining fields keep their earlier
    ''' values until the opening interval changes.
    ''' </summary>
    Private Shared Today As Decimal
    Private Shared TodayTotal As Decimal
    Private Shared LastYearSameWeekday As Decimal
    Private Shared LastYearSameWeekdayTotal As Decimal
    Private Shared LastWeek As Decimal
    Private Shared LastWeekLastYear As Decimal
    Private Shared ThisWeek As Decimal
    Private Shared ThisWeekLastYear As Decimal
    Private Shared NextWeek As Decimal
    Private Shared NextWeekLastYear As Decimal
    ''' <summary>
    ''' Returns twelve tab-separated fields in a fixed order that the receiver reads by
    ''' position: today so far, the same span a year earlier, the whole period now, the whole
    ''' period a year earlier, then last, this and next week each followed by its year-earlier
    ''' value, then the interval text and the status text.
    ''' </summary>
    Private Shared Function GetStatistics(DateToCheck As Date) As String
        Dim op = OpeningHour.GetOpeningInterval(DateToCheck)
        ' The weekday number, with Sunday moved to 7, minus the culture's first weekday when
        ' that is not Sunday, gives the number of days back to the week start. Example: a
        ' Wednesday in a Monday-first culture gives 3 - 1 = 2, so the week starts on the
        ' Monday two days earlier; a Sunday gives 7 - 1 = 6, the Monday six days earlier.
        Dim WkDay As Integer = DateToCheck.DayOfWeek
        If WkDay = DayOfWeek.Sunday Then WkDay = 7
        If DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek > DayOfWeek.Sunday Then
            WkDay -= DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek
        End If
        ' dtx is midnight at the start of the week. The weeks are the half-open ranges [dtx-7,
        ' dtx), [dtx, dtx+7) and [dtx+7, dtx+14). dtxLY is 52 weeks earlier, so it stays on
        ' the same weekday.
        Dim dtx As Date = DateToCheck.Date.AddDays(-WkDay)
        Dim dtxLY As Date = dtx.AddDays(-364)
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd = cn.CreateCommand
                cn.Open()
                ' Every parameter is added once, up front, so both batches below can share
                ' this command; each statement uses only the names it needs.
                cmd.Parameters.AddWithValue("FromDateTime", op.Key)
                cmd.Parameters.AddWithValue("ToDateTime", op.Value)
                cmd.Parameters.AddWithValue("DateToCheck", DateToCheck)
                cmd.Parameters.AddWithValue("FromDateTimeLY", op.Key.AddDays(-364))
                cmd.Parameters.AddWithValue("ToDateTimeLY", op.Value.AddDays(-364))
                cmd.Parameters.AddWithValue("DateToCheckLY", DateToCheck.AddDays(-364))
                cmd.Parameters.AddWithValue("WeekStart", dtx)
                cmd.Parameters.AddWithValue("LastWeekStart", dtx.AddDays(-7))
                cmd.Parameters.AddWithValue("NextWeekStart", dtx.AddDays(7))
                cmd.Parameters.AddWithValue("NextWeekEnd", dtx.AddDays(14))
                cmd.Parameters.AddWithValue("WeekStartLY", dtxLY)
                cmd.Parameters.AddWithValue("LastWeekStartLY", dtxLY.AddDays(-7))
                cmd.Parameters.AddWithValue("NextWeekStartLY", dtxLY.AddDays(7))
                cmd.Parameters.AddWithValue("NextWeekEndLY", dtxLY.AddDays(14))
                ' Each statement sums grossamount under the same turnover filter. Articles,
                ' customers and order templates flagged ExcludeTurnover are dropped, while
                ' null flags from the left joins count as included. linetype must be below 2,
                ' and ordertype 2 counts only when its template is not excluded. isnull turns
                ' an empty range into 0, so GetDecimal never meets a null. This batch covers
                ' three spans now: opening start to DateToCheck, the whole interval, and the
                ' current week. It also covers last year's opening start to last year's
                ' DateToCheck.
                cmd.CommandText = "Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@DateToCheck and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@WeekStart and orderlinedate<@NextWeekStart and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTimeLY and orderlinedate<@DateToCheckLY and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                ' Result sets come back in the order the statements were appended. Each
                ' NextResult/Read pair must follow that order; reordering either side assigns
                ' the figures to the wrong fields.
                Using sdr = cmd.ExecuteReader
                    sdr.Read() : Today = sdr.GetDecimal(0)
                    sdr.NextResult() : sdr.Read() : TodayTotal = sdr.GetDecimal(0)
                    sdr.NextResult() : sdr.Read() : ThisWeek = sdr.GetDecimal(0)
                    sdr.NextResult() : sdr.Read() : LastYearSameWeekday = sdr.GetDecimal(0)
                End Using
                ' The whole-period year-earlier figure and the other-week figures are
                ' re-queried only when the opening interval differs from the previous call.
                ' Otherwise the shared fields keep the values from that earlier call.
                If LastTime.Key = Date.MinValue OrElse LastTime.Key <> op.Key OrElse LastTime.Value <> op.Value Then
                    cmd.CommandText = "Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTimeLY and orderlinedate<@ToDateTimeLY and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                    cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@LastWeekStart and orderlinedate<@WeekStart and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                    cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@LastWeekStartLY and orderlinedate<@WeekStartLY and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                    cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@WeekStartLY and orderlinedate<@NextWeekStartLY and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                    cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@NextWeekStart and orderlinedate<@NextWeekEnd and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                    cmd.CommandText &= ";Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@NextWeekStartLY and orderlinedate<@NextWeekEndLY and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0)))"
                    ' Read in the same order these six statements were appended.
                    Using sdr = cmd.ExecuteReader
                        sdr.Read() : LastYearSameWeekdayTotal = sdr.GetDecimal(0)
                        sdr.NextResult() : sdr.Read() : LastWeek = sdr.GetDecimal(0)
                        sdr.NextResult() : sdr.Read() : LastWeekLastYear = sdr.GetDecimal(0)
                        sdr.NextResult() : sdr.Read() : ThisWeekLastYear = sdr.GetDecimal(0)
                        sdr.NextResult() : sdr.Read() : NextWeek = sdr.GetDecimal(0)
                        sdr.NextResult() : sdr.Read() : NextWeekLastYear = sdr.GetDecimal(0)
                    End Using
                End If
            End Using
        End Using
        ' Recorded after both batches have run, so the next call with the same interval skips
        ' the second batch.
        LastTime = op
        Dim res As New List(Of String)
        ' InvariantInfo always writes "." as the decimal separator, whatever the server
        ' culture, so the receiver parses the numbers the same way every time.
        res.Add(Today.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(LastYearSameWeekday.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(TodayTotal.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(LastYearSameWeekdayTotal.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(LastWeek.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(LastWeekLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(ThisWeek.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(ThisWeekLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(NextWeek.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(NextWeekLastYear.ToString(NumberFormatInfo.InvariantInfo))
        ' Day names and times here follow the current culture, unlike the invariant numbers
        ' above.
        res.Add(op.Key.ToString("dddd HH:mm") & " til " & op.Value.ToString("dddd HH:mm"))
        res.Add("Registrert kontant, kreditt og parkert pr " & DateToCheck.ToShortTimeString)
        Return Join(res.ToArray, vbTab)
    End Function
    ''' <summary>
    ''' Produces the same twelve-field layout as GetStatistics, but with a different date filter
    ''' and no caching. It runs one scalar query per figure on a single command and overwrites
    ''' its two parameters between runs.
    ''' </summary>
    Private Shared Function GetStatisticsOld(DateToCheck As Date) As String
        Dim op = OpeningHour.GetOpeningInterval(DateToCheck)
        Dim cn As SqlConnection = New SqlConnection(Database.CurrentDatabase)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.Parameters.AddWithValue("FromDateTime", op.Key)
        cmd.Parameters.AddWithValue("ToDateTime", DateToCheck)
        cn.Open()
        ' ordertype 1 is counted by invoicedate and ordertype 2 by orderlinedate; no other
        ' order type is counted.
        cmd.CommandText = "Select isnull(sum(grossamount),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid left join articles on articles.articleid=orderlines.articleid left join customers on customers.customerid=orders.customerid where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and ((ordertype=1 and invoicedate>=@FromDateTime and invoicedate<@ToDateTime) or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0) and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime))"
        ' ExecuteScalar returns an Object that is converted to Decimal. isnull in the query
        ' keeps that Object from being DBNull.
        Dim cashCreditAndParked As Decimal = cmd.ExecuteScalar
        ' Parameters(0) is FromDateTime and Parameters(1) is ToDateTime, by the order they
        ' were added. Here only the end moves out to the interval end, and the start is kept.
        cmd.Parameters(1).Value = op.Value
        Dim cashCredit As Decimal = cmd.ExecuteScalar
        ' Both bounds move back 364 days for the year-earlier span up to DateToCheck. The next
        ' run then moves only the end, to last year's interval end.
        cmd.Parameters(0).Value = op.Key.AddDays(-364)
        cmd.Parameters(1).Value = DateToCheck.AddDays(-364)
        Dim cashCreditAndParkedLastYear As Decimal = cmd.ExecuteScalar
        cmd.Parameters(1).Value = op.Value.AddDays(-364)
        Dim cashCreditLastYear As Decimal = cmd.ExecuteScalar
        ' Uken
        Dim WkDay As Integer = DateToCheck.DayOfWeek
        If WkDay = DayOfWeek.Sunday Then WkDay = 7
        If DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek > DayOfWeek.Sunday Then
            WkDay -= DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek
        End If
        Dim dtx As Date = DateToCheck.Date.AddDays(-WkDay)
        Dim dtxLY As Date = dtx.AddDays(-364)
        ' Each week figure sets both bounds before running, so no value from an earlier run
        ' carries into it. The order is last week, then this week, then next week, each
        ' followed by its year-earlier version.
        cmd.Parameters(0).Value = dtx.AddDays(-7)
        cmd.Parameters(1).Value = dtx
        Dim LastWeek As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = dtxLY.AddDays(-7)
        cmd.Parameters(1).Value = dtxLY
        Dim LastWeekLastYear As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = dtx
        cmd.Parameters(1).Value = dtx.AddDays(7)
        Dim ThisWeek As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = dtxLY
        cmd.Parameters(1).Value = dtxLY.AddDays(7)
        Dim ThisWeekLastYear As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = dtx.AddDays(7)
        cmd.Parameters(1).Value = dtx.AddDays(14)
        Dim NextWeek As Decimal = cmd.ExecuteScalar
        cmd.Parameters(0).Value = dtxLY.AddDays(7)
        cmd.Parameters(1).Value = dtxLY.AddDays(14)
        Dim NextWeekLastYear As Decimal = cmd.ExecuteScalar
        cn.Close()
        Dim res As New List(Of String)
        ' The field positions match GetStatistics, so the receiver can read either result the
        ' same way; only the wording of the final status text differs.
        res.Add(cashCreditAndParked.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(cashCreditAndParkedLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(cashCredit.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(cashCreditLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(LastWeek.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(LastWeekLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(ThisWeek.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(ThisWeekLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(NextWeek.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(NextWeekLastYear.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(op.Key.ToString("dddd HH:mm") & " til " & op.Value.ToString("dddd HH:mm"))
        res.Add("Status pr " & DateToCheck.ToString("dddd HH:mm"))
        Return Join(res.ToArray, vbTab)
    End Function
    ''' <summary>
    ''' Returns CRLF-separated lines. The first holds the interval start and end in the
    ''' culture-independent sortable "s" format, separated by a tab. Each line after it holds
    ''' one main group's id, name and summed turnover under the usual turnover filter.
    ''' </summary>
    Private Shared Function GetArticleGroupStatistics(dt As Date) As String
        Dim op = OpeningHour.GetOpeningInterval(dt)
        Dim res As New List(Of String)
        res.Add(op.Key.ToString("s") & vbTab & op.Value.ToString("s"))
        Dim cn As SqlConnection = New SqlConnection(Database.CurrentDatabase)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.Parameters.AddWithValue("FromDateTime", op.Key)
        cmd.Parameters.AddWithValue("ToDateTime", op.Value)
        cn.Open()
        Dim rdr As SqlDataReader
        cmd.CommandText = "Select maingroups.maingroupid, maingroups.name, sum(grossamount) from " &
            "orderlines inner join orders on orderlines.orderid=orders.orderid " &
            "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
            "left join articles on articles.articleid=orderlines.articleid " &
            "left join maingroups on maingroups.maingroupid=articles.maingroupid " &
            "left join customers on customers.customerid=orders.customerid " &
            "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) " &
            "and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) " &
            "and linetype<2 " &
            "and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
            "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
            "group by maingroups.maingroupid, maingroups.name"
        rdr = cmd.ExecuteReader
        While rdr.Read
            ' A null maingroupid comes from lines whose article is missing or has no main
            ' group. These lines are reported as id 0 with the name "(Blank)".
            If rdr.IsDBNull(0) Then
                res.Add("0" & vbTab & "(Blank)" & vbTab & rdr.GetDecimal(2).ToString(NumberFormatInfo.InvariantInfo))
            Else
                res.Add(rdr.GetInt32(0) & vbTab & rdr.GetString(1) & vbTab & rdr.GetDecimal(2).ToString(NumberFormatInfo.InvariantInfo))
            End If
        End While
        rdr.Close()
        cn.Close()
        ' Fields within a line are tab-separated and lines are CRLF-separated, so the receiver
        ' splits twice.
        Return Join(res.ToArray, vbCrLf)
    End Function
    ''' <summary>
    ''' Builds a multi-line report for the opening period: the interval, six summary lines, then
    ''' three blocks. Each block is a count line followed by one line per entry giving Name,
    ''' Count1, Amount1, Amount2 and Amount3. Four queries fill the blocks in order on one
    ''' command, and the cash-payment query only adjusts employees that the first query has
    ''' already added.
    ''' </summary>
    Private Shared Function GetTurnoverSinceDateTime(dt As Date) As String
        Dim op = OpeningHour.GetOpeningInterval(dt)
        Dim lc As Decimal
        Dim lcLY As Decimal
        Dim DevTurnover As Decimal
        Dim OrdersCount1 As Decimal
        Dim OrdersCount2 As Decimal
        Dim MaxInvoiceNumber As Decimal
        Dim dictUser As New Dictionary(Of Integer, TurnOver)
        Dim dictMainGroup1 As New Dictionary(Of Integer, TurnOver)
        Dim dictMainGroup2 As New Dictionary(Of Integer, TurnOver)
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = cn.CreateCommand
            cmd.Parameters.AddWithValue("FromDateTime", op.Key)
            cmd.Parameters.AddWithValue("ToDateTime", op.Value)
            cn.Open()
            ' Pr bruker, eksl. refunderte ordre
            cmd.CommandText = "select orders.EmployeeID, employees.Name, " &
                    "count(distinct orders.orderid), " &
                    "sum(grossamount), " &
                    "sum(case when refundnote=1 then grossamount end) " &
                "from orders inner join orderlines on orders.orderid=orderlines.OrderID left join employees on employees.employeeid=orders.employeeid where ordertype=1 and invoicedate>=@FromDateTime and invoicedate<@ToDateTime and linetype<2 group by orders.EmployeeID, Employees.Name"
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            While rdr.Read
                Dim id As Integer
                If Not rdr.IsDBNull(0) Then id = rdr.GetInt32(0)
                Dim t As New TurnOver
                If rdr.IsDBNull(1) Then
                    t.Name = String.Empty
                Else
                    t.Name = rdr.GetString(1)
                End If
                t.Count1 = rdr.GetInt32(2)
                t.Amount1 = rdr.GetDecimal(3)
                ' Amount1 starts as the gross total minus the refunded gross. The refunded sum
                ' is null when the employee has no refunded lines, and the gross is then left
                ' unchanged. Example: gross 1000 with 150 refunded gives 850.
                If Not rdr.IsDBNull(4) Then t.Amount1 -= rdr.GetDecimal(4)
                dictUser.Add(id, t)
            End While
            rdr.Close()
            ' Payments on invoices, grouped by the order's employee, by the sign of the
            ' payment type, and by refund note.
            cmd.CommandText = "select EmployeeID, sign(cashpaymenttype), refundnote, sum(amount), sum(case when CashPaymentType=-1 or CashPaymentType=-7 then amount end) from orders inner join CashPayments on orders.orderid=cashpayments.OrderID where ordertype=1 and invoicedate>@FromDateTime and invoicedate<@ToDateTime group by EmployeeID, sign(cashpaymenttype), refundnote"
            rdr = cmd.ExecuteReader
            While rdr.Read
                Dim id As Integer = 0
                If Not rdr.IsDBNull(0) Then id = rdr.GetInt32(0)
                Dim t As TurnOver
                ' Rows for employees not already in dictUser are skipped. Changing t in place
                ' updates the dictionary entry only if TurnOver is a reference type.
                If dictUser.TryGetValue(id, t) Then
                    ' Amount1 gets back payments of type -1 or -7, and then loses each
                    ' non-refund group's payment total; Amount2 collects payments whose type
                    ' is zero or positive. Example: a non-refund group with sign -1 and a
                    ' total of 500, of which 200 is types -1 or -7, changes Amount1 by +200 -
                    ' 500 = -300 and leaves Amount2 alone. With sign 1 and a total of 400,
                    ' Amount1 drops by 400 and Amount2 rises by 400.
                    If Not rdr.IsDBNull(4) Then t.Amount1 += rdr.GetDecimal(4)
                    If rdr.IsDBNull(2) OrElse Not rdr.GetBoolean(2) Then t.Amount1 -= rdr.GetDecimal(3)
                    If rdr.GetInt32(1) >= 0 Then t.Amount2 += rdr.GetDecimal(3)
                End If
            End While
            rdr.Close()
            ' Pr hovedgruppe
            cmd.CommandText = "Select orders.ordertype, maingroups.maingroupid, maingroups.name, sum(grossamount) from " &
                "orderlines inner join orders on orderlines.orderid=orders.orderid " &
                "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
                "left join articles on articles.articleid=orderlines.articleid " &
                "left join maingroups on maingroups.maingroupid=articles.maingroupid " &
                "left join customers on customers.customerid=orders.customerid " &
                "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) " &
                "and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) " &
                "and linetype<2 " &
                "and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
                "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
                "group by orders.ordertype, maingroups.maingroupid, maingroups.name"
            rdr = cmd.ExecuteReader
            While rdr.Read
                Dim id As Integer = 0
                If Not rdr.IsDBNull(1) Then id = rdr.GetInt32(1)
                Dim t As TurnOver
                ' The first row seen for a group creates its entry; a null maingroupid is
                ' keyed 0 and named "(Blank)".
                If Not dictMainGroup2.TryGetValue(id, t) Then
                    t = New TurnOver
                    If rdr.IsDBNull(2) Then
                        t.Name = "(Blank)"
                    Else
                        t.Name = rdr.GetString(2)
                    End If
                    dictMainGroup2.Add(id, t)
                End If
                ' Sold (cash, 1) rows go to Amount1, undelivered (credit, 2) rows to Amount2, and any other
                ' order type to Amount3.
                If rdr.GetInt32(0) = OrderType.Cash Then
                    t.Amount1 += rdr.GetDecimal(3)
                ElseIf rdr.GetInt32(0) = OrderType.Credit Then
                    t.Amount2 += rdr.GetDecimal(3)
                Else
                    t.Amount3 += rdr.GetDecimal(3)
                End If
            End While
            rdr.Close()
            ' Pr bruker, inkl. refunderte ordre
            cmd.CommandText = "Select orders.ordertype, employees.employeeid, employees.name, sum(grossamount) from " &
                "orderlines inner join orders on orderlines.orderid=orders.orderid " &
                "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
                "left join articles on articles.articleid=orderlines.articleid " &
                "left join employees on employees.employeeid=orderlines.employeeid " &
                "left join customers on customers.customerid=orders.customerid " &
                "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) " &
                "and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) " &
                "and linetype<2 " &
                "and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
                "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
                "group by orders.ordertype, employees.employeeid, employees.name"
            rdr = cmd.ExecuteReader
            While rdr.Read
                Dim id As Integer
                If Not rdr.IsDBNull(1) Then id = rdr.GetInt32(1)
                Dim t As TurnOver
                If Not dictMainGroup1.TryGetValue(id, t) Then
                    t = New TurnOver
                    ' The entry keeps the name from the first row seen for that employee id.
                    t.Name = rdr.GetString(2)
                    dictMainGroup1.Add(id, t)
                End If
                If rdr.GetInt32(0) = OrderType.Cash Then
                    t.Amount1 += rdr.GetDecimal(3)
                ElseIf rdr.GetInt32(0) = OrderType.Credit Then
                    t.Amount2 += rdr.GetDecimal(3)
                Else
                    t.Amount3 += rdr.GetDecimal(3)
                End If
            End While
            rdr.Close()
            cn.Close()
        End Using
        ' The receiver reads these lines by position: the interval, six summary figures, then
        ' each block as its entry count followed by that many lines.
        Dim res As New List(Of String)
        res.Add(op.Key.ToString("s") & vbTab & op.Value.ToString("s"))
        res.Add(OrdersCount1.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(DevTurnover.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(lc.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(lcLY.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(OrdersCount2.ToString(NumberFormatInfo.InvariantInfo))
        res.Add(MaxInvoiceNumber.ToString(NumberFormatInfo.InvariantInfo))
        ' The count line tells the receiver how many of the following lines belong to this
        ' block before the next block's count begins.
        res.Add(dictUser.Count)
        For Each t In dictUser.Values
            res.Add(t.Name & vbTab & t.Count1.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount1.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount2.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount3.ToString(NumberFormatInfo.InvariantInfo))
        Next
        res.Add(dictMainGroup1.Count)
        For Each t In dictMainGroup1.Values
            res.Add(t.Name & vbTab & t.Count1.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount1.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount2.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount3.ToString(NumberFormatInfo.InvariantInfo))
        Next
        res.Add(dictMainGroup2.Count)
        For Each t In dictMainGroup2.Values
            res.Add(t.Name & vbTab & t.Count1.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount1.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount2.ToString(NumberFormatInfo.InvariantInfo) & vbTab & t.Amount3.ToString(NumberFormatInfo.InvariantInfo))
        Next
        Return Join(res.ToArray, vbCrLf)
    End Function
End Class
