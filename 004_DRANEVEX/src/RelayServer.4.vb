' Builds plain-text reports and data objects: turnover totals for one opening interval, article
' sales for one main group, order status snapshots, and a protobuf article catalogue that is sent
' either whole or as the changes since a sync version. Each report opens a SQL connection and runs
' grouped queries bounded by OpeningHour.GetOpeningInterval. It folds the rows into dictionaries
' keyed by id, then joins tab-separated lines with newlines. ArticleSerializer switches SQL Server
' change tracking on before it reads anything, and its change-table queries depend on that setup.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.Threading
Imports System.IO
Imports ProtoBuf

Partial Public Class RelayServer

	''' <summary>
	''' Finds the opening interval around dt and returns a newline-joined report: the interval, six
	''' totals, then three blocks of turnover rows. The blocks cover the order's employee, the order
	''' line's employee and the main group. Each block starts with its row count so a reader can
	''' split the text. Rows carry names but not ids.
	''' </summary>
	Private Shared Function GetTurnoverSinceDateTime(dt As Date) As String

		Dim interval = OpeningHour.GetOpeningInterval(dt)
		Dim visningsautomater, brukere_turnover, salg_turnover, direkte_turnover, svn_turnover, kort_turnover As Decimal

		' Keyed by orders.EmployeeID, with a NULL id folded into 0. The first query fills it and
		' the payment query adjusts it.
		Dim TurnOvers As New Dictionary(Of Integer, TurnOver)
		' Keyed by the employee on each order line, which can differ from the employee on the
		' order.
		Dim EmployeeTurnovers As New Dictionary(Of Integer, TurnOver)
		' Keyed by main group id. Articles without a main group land under 0.
		Dim MaingroupTurnovers As New Dictionary(Of Integer, TurnOver)

		Using cn As New SqlConnection(Database.CurrentDatabase)

			Dim cm = cn.CreateCommand

			' The same two parameters serve all four queries below, because only CommandText
			' changes between them.
			cm.Parameters.AddWithValue("FromDateTime", interval.Key)
			cm.Parameters.AddWithValue("ToDateTime", interval.Value)

			cn.Open()

			' Covers sales orders (ordertype 1) invoiced in the interval, with linetype below 2.
			' Column 4 is the refunded gross, which is NULL when an employee has no refunds.
			cm.CommandText = "select orders.EmployeeID, employees.Name, count(distinct orders.orderid), sum(grossamount), " &
							 "sum(case when refundnote=1 then grossamount end) " &
							 "from orders inner join orderlines on orders.orderid=orderlines.OrderID " &
							 "left join employees on employees.employeeid=orders.employeeid " &
							 "where ordertype=1 and invoicedate>=@FromDateTime and invoicedate<@ToDateTime and linetype<2 " &
							 "group by orders.EmployeeID, Employees.Name"

			Dim rd = cm.ExecuteReader
			Dim id As Integer

			Dim oneEmployee As TurnOver

			While rd.Read

				id = 0
				If Not rd.IsDBNull(0) Then
					id = rd.GetInt32(0)
				End If

				oneEmployee = New TurnOver

				If rd.IsDBNull(1) Then
					oneEmployee.Name = String.Empty
				Else
					oneEmployee.Name = rd.GetString(1)
				End If

				' Amount1 starts as gross minus refunds; for example, 1000 sold with 100 refunded
				' gives 900.
				oneEmployee.Count1 = rd.GetInt32(2)
				oneEmployee.Amount1 = rd.GetDecimal(3)
				If Not rd.IsDBNull(4) Then
					oneEmployee.Amount1 -= rd.GetDecimal(4)
				End If

				' The group by yields one row per employee id, so each key is added once.
				TurnOvers.Add(id, oneEmployee)

			End While

			rd.Close()

			' Payments are grouped by employee, by the sign of the payment type and by the refund
			' flag, so one employee can yield several rows.
			cm.CommandText = "select EmployeeID, sign(cashpaymenttype), refundnote, sum(amount), " &
							  "sum(case when CashPaymentType=-1 or CashPaymentType=-7 then amount end) " & '-1 er salgsvalutering, -7 er rund opp
							  "from orders inner join CashPayments on orders.orderid=cashpayments.OrderID where ordertype=1 and invoicedate>@FromDateTime and invoicedate<@ToDateTime " &
							  "group by EmployeeID, sign(cashpaymenttype), refundnote"
			rd = cm.ExecuteReader

			Dim employeeid As Integer

			While rd.Read

				employeeid = 0

				If Not rd.IsDBNull(0) Then
					employeeid = rd.GetInt32(0)
				End If

				' Payments for employees with no sales row from the first query are ignored.
				If TurnOvers.TryGetValue(employeeid, oneEmployee) Then

					' Continuing the example, a non-refund group with sign 1 and sum 900 subtracts
					' 900 from Amount1 (900 → 0) and adds 900 to Amount2. A non-refund group with
					' sign -1, whose -1/-7 part and total are both -20, adds -20 and then
					' subtracts -20, leaving Amount1 unchanged.
					If Not rd.IsDBNull(4) Then
						oneEmployee.Amount1 += rd.GetDecimal(4)
					End If

					' Refund-flagged groups never reduce Amount1, and a NULL flag counts as not
					' refunded.
					If rd.IsDBNull(2) OrElse Not rd.GetBoolean(2) Then
						oneEmployee.Amount1 -= rd.GetDecimal(3)
					End If

					' Amount2 collects every group with payment type zero or above, refunded or
					' not.
					If rd.GetInt32(1) >= 0 Then
						oneEmployee.Amount2 += rd.GetDecimal(3)
					End If

				End If

			End While
			rd.Close()


			'turnover kategorie
			cm.CommandText = "Select orders.ordertype, maingroups.maingroupid, maingroups.name, sum(grossamount) " &
							 "from orderlines " &
							 "inner join orders on orderlines.orderid=orders.orderid " &
							 "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
							 "left join articles on articles.articleid=orderlines.articleid " &
							 "left join maingroups on maingroups.maingroupid=articles.maingroupid " &
							 "left join customers on customers.customerid=orders.customerid " &
							 "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
							 "group by orders.ordertype, maingroups.maingroupid, maingroups.name"

			rd = cm.ExecuteReader
			Dim maingroupid As Integer
			Dim maingrouptTurnOver As TurnOver

			While rd.Read

				maingroupid = 0
				If Not rd.IsDBNull(1) Then
					maingroupid = rd.GetInt32(1)
				End If

				' Rows are also grouped by ordertype, so one main group can arrive several times.
				' The first row creates the entry and later rows add to it.
				If Not MaingroupTurnovers.TryGetValue(maingroupid, maingrouptTurnOver) Then
					maingrouptTurnOver = New TurnOver
					If rd.IsDBNull(2) Then
						maingrouptTurnOver.Name = "(Blank)"
					Else
						maingrouptTurnOver.Name = rd.GetString(2)
					End If

					MaingroupTurnovers.Add(maingroupid, maingrouptTurnOver)
				End If

				' Type 1 goes to Amount1 and type 2 to Amount2. Any other type the filter lets
				' through (values below 1) goes to Amount3.
				If rd.GetInt32(0) = 1 Then
					'salg
					maingrouptTurnOver.Amount1 += rd.GetDecimal(3)
				ElseIf rd.GetInt32(0) = 2 Then
					'preorder
					maingrouptTurnOver.Amount2 += rd.GetDecimal(3)
				Else
					'arkiv
					maingrouptTurnOver.Amount3 += rd.GetDecimal(3)
				End If


			End While

			rd.Close()

			'orderlines
			cm.CommandText = "Select orders.ordertype, employees.employeeid, employees.name, sum(grossamount) " &
							 "from orderlines " &
							 "inner join orders on orderlines.orderid=orders.orderid " &
							 "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
							 "left join articles on articles.articleid=orderlines.articleid " &
							 "left join employees on employees.employeeid=orderlines.employeeid " &
							 "left join customers on customers.customerid=orders.customerid " &
							 "where (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
							 "group by orders.ordertype, employees.employeeid, employees.name"
			rd = cm.ExecuteReader

			Dim orderlines_employeeid As Integer
			Dim lineTurnOver As TurnOver


			While rd.Read

				orderlines_employeeid = 0
				If Not rd.IsDBNull(1) Then
					orderlines_employeeid = rd.GetInt32(1)
				End If

				' An order-line employee of NULL is folded into key 0 with an empty name.
				If Not EmployeeTurnovers.TryGetValue(orderlines_employeeid, lineTurnOver) Then
					lineTurnOver = New TurnOver
					If rd.IsDBNull(2) Then
						lineTurnOver.Name = String.Empty
					Else
						lineTurnOver.Name = rd.GetString(2)
					End If
					EmployeeTurnovers.Add(orderlines_employeeid, lineTurnOver)
				End If

				If rd.GetInt32(0) = 1 Then
					'salg
					lineTurnOver.Amount1 += rd.GetDecimal(3)
				ElseIf rd.GetInt32(0) = 2 Then
					'preorder
					lineTurnOver.Amount2 += rd.GetDecimal(3)
				Else
					'arkiv
					lineTurnOver.Amount3 += rd.GetDecimal(3)
				End If

			End While

			rd.Close()

			cn.Close()

		End Using

		Dim ls As New List(Of String)
		' The sortable "s" format and the invariant culture used below keep the text independent
		' of server culture, so decimals always use a dot.
		ls.Add(interval.Key.ToString("s") & vbTab & interval.Value.ToString("s"))
		ls.Add(svn_turnover.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		ls.Add(direkte_turnover.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		ls.Add(brukere_turnover.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		ls.Add(salg_turnover.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		ls.Add(kort_turnover.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		ls.Add(visningsautomater.ToString(Globalization.NumberFormatInfo.InvariantInfo))

		' The count line tells the reader how many row lines follow before the next block. Each
		' row is Name, Count1, Amount1, Amount2 and Amount3, separated by tabs.
		ls.Add(TurnOvers.Count)
		For Each a In TurnOvers.Values
			ls.Add(a.Name & vbTab & a.Count1.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount1.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount2.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount3.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		Next

		' Only the first block sets Count1; here and in the next block it keeps whatever default
		' TurnOver gives it.
		ls.Add(EmployeeTurnovers.Count)
		For Each a In EmployeeTurnovers.Values
			ls.Add(a.Name & vbTab & a.Count1.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount1.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount2.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount3.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		Next

		ls.Add(MaingroupTurnovers.Count)
		For Each a In MaingroupTurnovers.Values
			ls.Add(a.Name & vbTab & a.Count1.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount1.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount2.ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & a.Amount3.ToString(Globalization.NumberFormatInfo.InvariantInfo))
		Next

		Return Join(ls.ToArray, vbNewLine)

	End Function

	''' <summary>
	''' Lists articles sold within one main group during the opening interval around dt. The first
	''' line holds the interval, then each line gives id, article number, name, gross amount and
	''' summed quantity, tab-separated.
	''' </summary>
	Private Shared Function GetArticleStatistics(MainGroupId As Integer, dt As Date) As String

		Dim interval = OpeningHour.GetOpeningInterval(dt)
		Dim ls As New List(Of String)

		ls.Add(interval.Key.ToString("s") & vbTab & interval.Value.ToString("s"))

		Dim cn As New SqlConnection(Database.CurrentDatabase)
		Dim cm = cn.CreateCommand

		cm.Parameters.AddWithValue("FromDateTime", interval.Key)
		cm.Parameters.AddWithValue("ToDateTime", interval.Value)

		' A MainGroupId of 0 selects articles with no main group, matching the 0 key the turnover
		' report uses for a NULL group. The separate query is needed because NULL never equals a
		' parameter value.
		If MainGroupId = 0 Then
			cm.CommandText = "Select articles.articleid, articles.articleno, articles.name, sum(grossamount), sum(count) " &
							 "from orderlines " &
							 "inner join orders on orderlines.orderid=orders.orderid " &
							 "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
							 "left join articles on articles.articleid=orderlines.articleid " &
							 "left join customers on customers.customerid=orders.customerid " &
							 "where articles.maingroupid is null and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
							 "group by articles.articleid, articles.articleno, articles.name"
		Else
			cm.Parameters.AddWithValue("MainGroupId", MainGroupId)

			cm.CommandText = "Select articles.articleid, articles.articleno, articles.name, sum(grossamount), sum(count) " &
							 "from orderlines " &
							 "inner join orders on orderlines.orderid=orders.orderid " &
							 "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
							 "left join articles on articles.articleid=orderlines.articleid " &
							 "left join customers on customers.customerid=orders.customerid " &
							 "where articles.maingroupid=@maingroupid and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
							 "group by articles.articleid, articles.articleno, articles.name"
		End If

		cn.Open()

		Dim rd = cm.ExecuteReader

		While rd.Read
			' Amounts use the invariant culture, like the turnover report.
			ls.Add(rd.GetInt32(0) & vbTab & rd.GetString(1) & vbTab & rd.GetString(2) & vbTab & rd.GetDecimal(3).ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & rd.GetDecimal(4).ToString(Globalization.NumberFormatInfo.InvariantInfo))
		End While
		rd.Close()

		cn.Close()

		Return Join(ls.ToArray, vbNewLine)

	End Function

	''' <summary>
	''' Holds an order id together with the total and tip to be paid.
	''' </summary>
	Private Class PaymentRequest
		Public OrderId As Integer
		Public TotalAmount As Decimal
		Public Tip As Decimal
	End Class

	''' <summary>
	''' Snapshot of one order plus two flags, both read from the current setup when the snapshot is
	''' built.
	''' </summary>
	Private Class OrderStatus
		Public Order As OrderInfo
		Public AllowPayments As Boolean
		Public SupportsVipps As Boolean

		Sub New(o As DRANEVEX.Order)
			Order = New OrderInfo(o)
			' True only when the temp-receipt QR setting is ShowWithPaymentOption; any other
			' setting leaves payments off.
			AllowPayments = SetupPrinting.SharedQrOnTempReceipt = DRANEVEX.QrOnTempReceipt.ShowWithPaymentOption
			SupportsVipps = SetupMobilePayment.IsActive
		End Sub

		''' <summary>
		''' Copies the header fields, then maps each order line (Description → ArticleName, Count →
		''' Quantity) and each cash payment (name, amount, tip) into new flat objects.
		''' </summary>
		Public Class OrderInfo
			Public OrderId As Integer
			Public OrderType As Integer
			Public OrderDate As Date
			Public InvoiceDate As Date?
			Public Reference As String
			Public GrossAmount As Decimal
			Public OrderLines As New List(Of OrderLine)
			Public Payments As New List(Of Payment)

			Sub New(o As DRANEVEX.Order)

				OrderId = o.ID
				OrderType = o.OrderType
				OrderDate = o.OrderDate
				InvoiceDate = o.InvoiceDate
				Reference = o.Reference
				GrossAmount = o.Amount

				For Each ol As DRANEVEX.OrderLine In o.OrderLines
					Dim oNew As New OrderLine
					oNew.ArticleName = ol.Description
					oNew.Quantity = ol.Count
					oNew.GrossAmount = ol.Amount
					OrderLines.Add(oNew)
				Next

				For Each cp As CashPayment In o.CashPayments
					Dim oNew As New Payment
					oNew.Name = cp.Name
					oNew.Amount = cp.Amount
					oNew.Tip = cp.Tip
					Payments.Add(oNew)
				Next

			End Sub

		End Class

		Public Class OrderLine
			Public ArticleName As String
			Public Quantity As Decimal
			Public GrossAmount As Decimal
		End Class

		Public Class Payment
			Public Name As String
			Public Amount As Decimal
			Public Tip As Decimal
		End Class

	End Class

	''' <summary>
	''' Flat article description with no protobuf attributes, unlike the types below.
	''' </summary>
	Public Class Article
		Public Id As Integer
		Public ArticleNo As String
		Public Name As String
		Public Price As Decimal
		Public Description As String
		Public Image As String
		Public AvailiableStock As Decimal
	End Class

	''' <summary>
	''' Tags 1–3 identify each field on the wire, so renumbering them breaks readers of messages
	''' already written.
	''' </summary>
	<ProtoContract>
	Public Class ErrorInfo

		<ProtoMember(1)>
		Public Property Message As String
		<ProtoMember(2)>
		Public Property Data As New Dictionary(Of String, String)
		<ProtoMember(3)>
		Public Property DeveloperMessage As String

	End Class

	<ProtoContract>
	Partial Public Class ArticleSerializer
		''' <summary>
		''' On a full load these lists receive every size and color. On an incremental load they
		''' receive only the sizes and colors referenced by the changed articles' combinations.
		''' </summary>
		<ProtoMember(1)>
		Public Property Sizes As New List(Of SizeInfo)
		<ProtoMember(2)>
		Public Property Colors As New List(Of ColorInfo)

		''' <summary>
		''' Builds the sync payload from LastSync, a change-tracking version. It enables tracking,
		''' then loads all articles or only those changed since LastSync, with their size/color
		''' combinations, EAN numbers, the sizes and colors involved, and deleted ids. The token is
		''' checked after setup and on every row read.
		''' </summary>
		Public Sub New(LastSync As Long, cancellationToken As CancellationToken)
			' Setup failures are swallowed so that a missing permission does not stop the sync.
			' The change-table queries below still rely on this setup having succeeded.
			Try
				Using cn As New SqlConnection(Database.CurrentDatabase)
					Using cm As New SqlCommand("Select database_id FROM sys.change_tracking_databases WHERE database_id= DB_ID()", cn)
						cn.Open()
						If cm.ExecuteScalar Is Nothing Then
							' The 20-day retention bounds how far back an incremental sync can
							' reach; an older LastSync falls below the minimum valid version.
							cm.CommandText = "ALTER DATABASE CURRENT Set CHANGE_TRACKING = On (CHANGE_RETENTION = 20 DAYS, AUTO_CLEANUP = On)"
							cm.ExecuteNonQuery()
						End If
						cm.CommandText = "Select object_id from sys.change_tracking_tables where object_id=object_id('Articles')"
						If cm.ExecuteScalar Is Nothing Then
							cm.CommandText = "ALTER TABLE Articles ENABLE CHANGE_TRACKING WITH (TRACK_COLUMNS_UPDATED = OFF)"
							cm.ExecuteNonQuery()
						End If
						' Each grant step has its own Try, so one failing does not skip the other.
						Try
							Database.AddDbUser("ALTALIOHandHeld", "YOUR_DB_PASSWORD", True, Database.CurrentDatabase)
						Catch ex As Exception
						End Try
						Try
							cm.CommandText = "grant view change tracking on Articles to pckhandheld"
							cm.ExecuteNonQuery()
						Catch ex As Exception
						End Try
					End Using
				End Using
			Catch ex As Exception
			End Try

			cancellationToken.ThrowIfCancellationRequested()

			' Read before loading, so a change made while loading has a higher version and is
			' picked up by a later sync that starts from NextSync.
			NextSync = GetChangeTrackingCurrentVersion()
			Dim where As String
			' A version older than the minimum that change tracking still keeps cannot describe
			' all changes. The filter is therefore dropped and every article is sent, for example
			' LastSync 0 when the minimum valid version is above 0.
			If LastSync < GetChangeTrackingMinValidVersion("Articles") Then
				where = String.Empty
			Else
				' LastSync is a Long, so concatenating it puts only digits into the SQL text.
				where = "ArticleId in (select ArticleId from CHANGETABLE(CHANGES Articles, " & LastSync & ") As A)"
			End If

			Dim dicArticles As New Dictionary(Of Integer, ArticleInfo)

			Using cn As New SqlConnection(Database.CurrentDatabase)
				cn.Open()
				Using cm As New SqlCommand("Select ArticleId, ArticleNo, Name, SalesPrice, Status from Articles", cn)
					If Not String.IsNullOrWhiteSpace(where) Then
						cm.CommandText = cm.CommandText & " where " & where
					End If
					Using rd = cm.ExecuteReader
						While rd.Read
							cancellationToken.ThrowIfCancellationRequested()
							Dim oArticle As New ArticleInfo
							oArticle.Id = rd.GetInt32(0)
							If rd.IsDBNull(1) Then
								oArticle.No = String.Empty
							Else
								oArticle.No = rd.GetString(1)
							End If
							oArticle.Name = rd.GetString(2)
							oArticle.Price = rd.GetDecimal(3)
							oArticle.Status = rd.GetInt32(4)
							dicArticles.Add(oArticle.Id, oArticle)
							Articles.Add(oArticle)
						End While
					End Using

					' Only articles with UseSizeColor=1 contribute combinations. The filter gets
					' the SizeColors. prefix so that ArticleId is not ambiguous with the joined
					' Articles table.
					cm.CommandText = "select SizeColorId, SizeId, ColorId, SizeColors.ArticleID from SizeColors inner join Articles on SizeColors.ArticleID=Articles.ArticleID and Articles.UseSizeColor=1"
					If Not String.IsNullOrWhiteSpace(where) Then
						cm.CommandText = cm.CommandText & " where SizeColors." & where
					End If
					Using rd = cm.ExecuteReader
						While rd.Read
							cancellationToken.ThrowIfCancellationRequested()
							Dim oArticle As ArticleInfo
							' Rows for articles not loaded above are skipped, and a NULL size or
							' color leaves the default id.
							If dicArticles.TryGetValue(rd.GetInt32(3), oArticle) Then
								Dim oSizeColor As New SizeColorInfo
								oSizeColor.SizeColorId = rd.GetInt32(0)
								If Not rd.IsDBNull(1) Then oSizeColor.SizeId = rd.GetInt32(1)
								If Not rd.IsDBNull(2) Then oSizeColor.ColorId = rd.GetInt32(2)
								oArticle.AddSizeColor(oSizeColor)
							End If
						End While
					End Using

					cm.CommandText = "select ArticleId, SizeColorId, EanNo from EanNos"
					If Not String.IsNullOrWhiteSpace(where) Then
						cm.CommandText = cm.CommandText & " where " & where
					End If
					Using rd = cm.ExecuteReader
						While rd.Read
							cancellationToken.ThrowIfCancellationRequested()
							Dim oArticle As ArticleInfo
							' NULL EANs are skipped, and an EAN with no size/color is attached
							' under id 0.
							If Not rd.IsDBNull(2) AndAlso dicArticles.TryGetValue(rd.GetInt32(0), oArticle) Then
								If rd.IsDBNull(1) Then
									oArticle.AddEanNo(0, rd.GetString(2))
								Else
									oArticle.AddEanNo(rd.GetInt32(1), rd.GetString(2))
								End If
							End If
						End While
					End Using

					cm.CommandText = "select SizeId, Name from Sizes"
					If Not String.IsNullOrWhiteSpace(where) Then
						' Limits sizes to those used by the changed articles' combinations.
						cm.CommandText = cm.CommandText & " where SizeId in (Select SizeId from SizeColors where " & where & ")"
					End If
					Using rd = cm.ExecuteReader
						While rd.Read
							cancellationToken.ThrowIfCancellationRequested()
							Dim oSize As New SizeInfo
							oSize.Id = rd.GetInt32(0)
							oSize.Name = rd.GetString(1)
							Sizes.Add(oSize)
						End While
					End Using

					cm.CommandText = "select ColorId, Name from Colors"
					If Not String.IsNullOrWhiteSpace(where) Then
						cm.CommandText = cm.CommandText & " where ColorId in (Select ColorId from SizeColors where " & where & ")"
					End If
					Using rd = cm.ExecuteReader
						While rd.Read
							cancellationToken.ThrowIfCancellationRequested()
							Dim oColor As New ColorInfo
							oColor.Id = rd.GetInt32(0)
							oColor.Name = rd.GetString(1)
							Colors.Add(oColor)
						End While

					End Using

					' Deleted articles no longer exist in Articles, so the queries above cannot
					' return them; their ids come from the change table. Me.LastSync records the
					' version the delta starts from, or 0 when the whole table was sent.
					If Not String.IsNullOrWhiteSpace(where) Then
						Me.LastSync = LastSync

						cm.CommandText = "select ArticleId from CHANGETABLE(CHANGES Articles, " & LastSync & ") as a" &
										 " where SYS_CHANGE_OPERATION='D'"

						Using rd = cm.ExecuteReader
							While rd.Read
								cancellationToken.ThrowIfCancellationRequested()
								DeletedArticleIds.Add(rd.GetInt32(0))
							End While
						End Using
					Else
						Me.LastSync = 0
					End If

				End Using

			End Using

		End Sub

		''' <summary>
		''' Writes the tagged members with protobuf-net into a memory buffer and returns its bytes.
		''' </summary>
		Public Function ToByteArray() As Byte()
			Using ms As New MemoryStream
				ProtoBuf.Serializer.Serialize(Of ArticleSerializer)(ms, Me)
				Return ms.ToArray
			End Using

		End Function

	End Class

End Class
