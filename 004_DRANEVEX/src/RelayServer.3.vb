' Produces what the relay server sends out: a tab-separated sales report per article for the
' opening interval that contains a given date, order status snapshots with their lines and cash
' payments, and a protobuf-encoded article catalogue for handheld devices. ArticleSerializer does
' all its database work in its constructor. It first makes sure SQL Server change tracking is on
' for the database and the Articles table. It then reads the current tracking version into
' NextSync and loads articles, size/colour rows, barcodes, sizes, colours and deleted ids, either
' all of them or only those changed since the caller's LastSync. ToByteArray then encodes the
' filled object, and NextSync is the version a later call can pass as LastSync to get only newer
' changes.
Imports System.Threading
Imports RelayShared

Partial Public Class RelayServer

    ''' <summary>
    ''' Returns lines joined by CR LF. The first line holds the interval start and end in sortable
    ''' "s" format, separated by a tab. Each further line holds article id, article number, name,
    ''' summed gross amount and summed count, separated by tabs. If no order lines match, only the
    ''' interval line is returned.
    ''' </summary>
    Private Shared Function GetArticleStatistics(MainGroupId As Integer, dt As Date) As String
        ' The key is used as an inclusive start and the value as an exclusive end (>= and < in the
        ' query), so a line stamped exactly at the end time falls into the next interval.
        Dim Interval As KeyValuePair(Of Date, Date) = OpeningHour.GetOpeningInterval(dt)
        Dim Results As New List(Of String)
        Results.Add(Interval.Key.ToString("s") & vbTab & Interval.Value.ToString("s"))
        Dim cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
        Dim cmd = cn.CreateCommand
        cmd.Parameters.AddWithValue("FromDateTime", Interval.Key)
        cmd.Parameters.AddWithValue("ToDateTime", Interval.Value)
        ' MainGroupId 0 does not mean all groups: it selects only lines whose article has no main
        ' group (maingroupid is null).
        If MainGroupId = 0 Then
            ' Turnover is counted only when the article and the customer are not flagged
            ' ExcludeTurnover (null counts as not flagged). Lines must also have linetype below 2.
            ' Orders with ordertype below 2 always count, while ordertype 2 counts only if its
            ' template is not flagged.
            cmd.CommandText = "Select articles.articleid, articles.articleno, articles.name, sum(grossamount), sum(count) from " &
            "orderlines inner join orders on orderlines.orderid=orders.orderid " &
            "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
            "left join articles on articles.articleid=orderlines.articleid " &
            "left join customers on customers.customerid=orders.customerid " &
            "where articles.maingroupid is null and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) " &
            "and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) " &
            "and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
            "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
            "group by articles.articleid, articles.articleno, articles.name"
        Else
            ' This parameter is added only in this branch because only this query text references
            ' it.
            cmd.Parameters.AddWithValue("MainGroupId", MainGroupId)
            cmd.CommandText = "Select articles.articleid, articles.articleno, articles.name, sum(grossamount), sum(count) from " &
                "orderlines inner join orders on orderlines.orderid=orders.orderid " &
                "left join ordertemplates on orders.ordertemplateid=ordertemplates.ordertemplateid " &
                "left join articles on articles.articleid=orderlines.articleid " &
                "left join customers on customers.customerid=orders.customerid " &
                "where articles.maingroupid=@maingroupid and (articles.ExcludeTurnover is null or articles.ExcludeTurnover=0) " &
                "and (customers.ExcludeTurnover is null or customers.ExcludeTurnover=0) " &
                "and linetype<2 and orderlinedate>=@FromDateTime and orderlinedate<@ToDateTime " &
                "and (ordertype<2 or (ordertype=2 and (ordertemplates.ExcludeTurnover is null or ordertemplates.ExcludeTurnover=0))) " &
                "group by articles.articleid, articles.articleno, articles.name"
        End If
        cn.Open()
        Dim dr = cmd.ExecuteReader
        While dr.Read
            ' Column indexes follow the select list. Sums are written with invariant formatting,
            ' so 1234.5 never becomes 1234,5 on a server with a comma-decimal culture.
            Results.Add(dr.GetInt32(0) & vbTab & dr.GetString(1) & vbTab & dr.GetString(2) & vbTab & dr.GetDecimal(3).ToString(Globalization.NumberFormatInfo.InvariantInfo) & vbTab & dr.GetDecimal(4).ToString(Globalization.NumberFormatInfo.InvariantInfo))
        End While
        dr.Close()
        cn.Close()
        ' The interval line was added before the loop, so it always comes first.
        Return Join(Results.ToArray, vbNewLine)
    End Function

    Private Class PaymentRequest
        Public OrderId As Integer
        Public TotalAmount As Decimal
        Public Tip As Decimal
    End Class

    ''' <summary>
    ''' Snapshot of an order for a client. Both flags are read from the current setup once, at
    ''' construction, and do not follow later setup changes.
    ''' </summary>
    Private Class OrderStatus
        Public Order As OrderInfo
        Public AllowPayments As Boolean
        Public SupportsVipps As Boolean

        Public Sub New(o As Order)
            Me.Order = New OrderInfo(o)
            ' True only when the temporary-receipt QR setting is ShowWithPaymentOption; every
            ' other setting gives false.
            AllowPayments = SetupPrinting.SharedQrOnTempReceipt = QrOnTempReceipt.ShowWithPaymentOption
            SupportsVipps = SetupMobilePayment.IsActive()
        End Sub

        Public Class OrderInfo
            Public OrderId As Integer
            Public OrderType As Integer
            Public OrderDate As Date
            Public InvoiceDate As Date?
            Public Reference As String
            Public GrossAmount As Decimal
            Public OrderLines As New List(Of OrderLine)
            Public Payments As New List(Of Payment)

            ''' <summary>
            ''' Copies the order header, maps each order line (Description to ArticleName, Count to
            ''' Quantity, Amount to GrossAmount) and each cash payment with its tip, keeping the
            ''' order in which the source collections enumerate.
            ''' </summary>
            Public Sub New(o As Order)
                OrderId = o.ID
                Me.OrderType = o.OrderType
                OrderDate = o.OrderDate
                InvoiceDate = o.InvoiceDate
                Reference = o.Reference
                GrossAmount = o.Amount
                For Each ol As DRANEVEX.OrderLine In o.OrderLines
                    Dim l As New OrderLine
                    l.ArticleName = ol.Description
                    l.Quantity = ol.Count
                    l.GrossAmount = ol.Amount
                    OrderLines.Add(l)
                Next
                For Each cp As CashPayment In o.CashPayments
                    Dim p As New Payment
                    p.Name = cp.Name
                    p.Amount = cp.Amount
                    p.Tip = cp.Tip
                    Payments.Add(p)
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
    ''' The protobuf member numbers 1 to 3 identify the fields on the wire. Changing them breaks
    ''' decoding on any side that uses the current numbering. Data starts as an empty dictionary
    ''' rather than Nothing.
    ''' </summary>
    <ProtoBuf.ProtoContract>
    Public Class ErrorInfo
        <ProtoBuf.ProtoMember(1)>
        Public Property Message As String
        <ProtoBuf.ProtoMember(2)>
        Public Property Data As New Dictionary(Of String, String)
        <ProtoBuf.ProtoMember(3)>
        Public Property DeveloperMessage As String
    End Class

    <ProtoBuf.ProtoContract>
    Public Class ArticleSerializer

        ''' <summary>
        ''' LastSync is a change-tracking version from an earlier NextSync. If it is older than the
        ''' table's minimum valid version, a full catalogue is built instead of a delta.
        ''' Cancellation throws OperationCanceledException out of the constructor, so no half-filled
        ''' object is returned.
        ''' </summary>
        Public Sub New(LastSync As Long, cancellationToken As CancellationToken)
            ' Every exception in this setup block is swallowed. If the account cannot alter the
            ' database or table, construction goes on and depends on tracking already being
            ' enabled.
            Try
                Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
                    Using cmd As New SqlClient.SqlCommand("Select database_id FROM sys.change_tracking_databases WHERE database_id= DB_ID()", cn)
                        cn.Open()
                        ' ExecuteScalar returns Nothing when the query yields no row, which here
                        ' means tracking is off for the current database.
                        If cmd.ExecuteScalar Is Nothing Then
                            'Sikre at change_tracking_databases er On på databasen
                            cmd.CommandText = "ALTER DATABASE CURRENT Set CHANGE_TRACKING = On (CHANGE_RETENTION = 20 DAYS, AUTO_CLEANUP = On)"
                            cmd.ExecuteNonQuery()
                        End If
                        ' A row exists only if tracking is enabled on the Articles table itself.
                        cmd.CommandText = "Select object_id from sys.change_tracking_tables where object_id=object_id('Articles')"
                        If cmd.ExecuteScalar Is Nothing Then
                            'Sikre ac change_tracking_tables er aktiv på tabellen
                            cmd.CommandText = "ALTER TABLE Articles ENABLE CHANGE_TRACKING WITH (TRACK_COLUMNS_UPDATED = OFF)"
                            cmd.ExecuteNonQuery()
                        End If

                        Try
                            ' Any failure here is ignored, so the sync continues either way.
                            PELLANOR.Database.AddDbUser("ALTALIOHandHeld", "YOUR_DB_PASSWORD", True, PELLANOR.Database.CurrentDatabase)
                        Catch ex As Exception

                        End Try
                        'Brugeren skal have view change tracking for at kunne hente ændringerne og dermed tilgå funktioner som CHANGETABLE, og CHANGE_TRACKING_CURRENT_VERSION 
                        Try
                            ' A failure of the grant is ignored as well.
                            cmd.CommandText = "grant view change tracking on Articles to pckhandheld"
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception

                        End Try
                    End Using
                End Using
            Catch ex As Exception

            End Try
            cancellationToken.ThrowIfCancellationRequested()
            ' The version is read before the data queries. A change committed while the queries
            ' run may already appear in this payload and will be sent again next time because its
            ' version is above NextSync. Such changes are duplicated, never lost.
            NextSync = GetChangeTrackingCurrentVersion()
            Dim sChangedArticles As String
            'Der kræves, at change_tracking er enableret på Articles
            If LastSync < GetChangeTrackingMinValidVersion("Articles") Then
                sChangedArticles = String.Empty
            Else
                ' The same filter text is appended to every following query, prefixed with
                ' "SizeColors." where the column name would be ambiguous. Deleted articles match
                ' it but have no Articles row left, so they arrive only through the deletion query
                ' at the end.
                sChangedArticles = "ArticleId in (select ArticleId from CHANGETABLE(CHANGES Articles, " & LastSync & ") As A)"
            End If
            ' Index used to attach size/colour rows and barcodes to the articles loaded here.
            Dim dicArticles As New Dictionary(Of Integer, ArticleInfo)
            Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("Select ArticleId, ArticleNo, Name, SalesPrice, Status from Articles", cn)
                    If Not String.IsNullOrWhiteSpace(sChangedArticles) Then
                        cmd.CommandText &= " where " & sChangedArticles
                    End If
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim ai As New ArticleInfo
                            ai.Id = dr.GetInt32(0)
                            ' A null article number becomes an empty string. Name, price and
                            ' status are read without null checks.
                            If dr.IsDBNull(1) Then
                                ai.No = String.Empty
                            Else
                                ai.No = dr.GetString(1)
                            End If
                            ai.Name = dr.GetString(2)
                            ai.Price = dr.GetDecimal(3)
                            ai.Status = dr.GetInt32(4)
                            dicArticles.Add(ai.Id, ai)
                            Articles.Add(ai)
                        End While
                    End Using
                    ' Only articles with UseSizeColor=1 get size/colour rows, and rows whose
                    ' article was not loaded above are skipped by the TryGetValue below.
                    cmd.CommandText = "select SizeColorId, SizeId, ColorId, SizeColors.ArticleID from SizeColors inner join Articles on SizeColors.ArticleID=Articles.ArticleID and Articles.UseSizeColor=1"
                    If Not String.IsNullOrWhiteSpace(sChangedArticles) Then
                        cmd.CommandText &= " where SizeColors." & sChangedArticles
                    End If
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Dim ai As ArticleInfo
                        While dr.Read
                            cancellationToken.ThrowIfCancellationRequested()
                            If dicArticles.TryGetValue(dr.GetInt32(3), ai) Then
                                Dim sci As New SizeColorInfo
                                sci.SizeColorId = dr.GetInt32(0)
                                ' A null SizeId or ColorId leaves the property at 0.
                                If Not dr.IsDBNull(1) Then
                                    sci.SizeId = dr.GetInt32(1)
                                End If
                                If Not dr.IsDBNull(2) Then
                                    sci.ColorId = dr.GetInt32(2)
                                End If
                                ' AddSizeColor uses Dictionary.Add, so a second row with the same
                                ' SizeColorId for one article throws and aborts the constructor.
                                ai.AddSizeColor(sci)
                            End If
                        End While
                    End Using
                    ' Barcodes must be read after size/colour rows: AddEanNo looks up the
                    ' article's size colours, and if this order were reversed every barcode would
                    ' land on the article level. Rows with a null barcode are skipped.
                    cmd.CommandText = "select ArticleId, SizeColorId, EanNo from EanNos"
                    If Not String.IsNullOrWhiteSpace(sChangedArticles) Then
                        cmd.CommandText &= " where " & sChangedArticles
                    End If
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Dim ai As ArticleInfo
                        While dr.Read
                            cancellationToken.ThrowIfCancellationRequested()
                            If Not dr.IsDBNull(2) Then
                                If dicArticles.TryGetValue(dr.GetInt32(0), ai) Then
                                    If dr.IsDBNull(1) Then
                                        'Vare uden farve+størrelse
                                        ai.AddEanNo(0, dr.GetString(2))
                                    Else
                                        'Vare  med farve+størrelse
                                        ai.AddEanNo(dr.GetInt32(1), dr.GetString(2))
                                    End If
                                End If
                            End If
                        End While
                    End Using
                    ' In a delta, only sizes referenced by a size/colour row of a changed article
                    ' are sent, even if the size itself did not change. A full sync sends all
                    ' sizes.
                    cmd.CommandText = "select SizeId, Name from Sizes"
                    If Not String.IsNullOrWhiteSpace(sChangedArticles) Then
                        cmd.CommandText &= " where SizeId in (Select SizeId from SizeColors where " & sChangedArticles & ")"
                    End If
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim si As New SizeInfo
                            si.Id = dr.GetInt32(0)
                            si.Name = dr.GetString(1)
                            Sizes.Add(si)
                        End While
                    End Using
                    ' Colours are filtered the same way as sizes.
                    cmd.CommandText = "select ColorId, Name from Colors"
                    If Not String.IsNullOrWhiteSpace(sChangedArticles) Then
                        cmd.CommandText &= " where ColorId in (Select ColorId from SizeColors where " & sChangedArticles & ")"
                    End If
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim ci As New ColorInfo
                            ci.Id = dr.GetInt32(0)
                            ci.Name = dr.GetString(1)
                            Colors.Add(ci)
                        End While
                    End Using
                    ' A delta echoes the caller's LastSync and lists deleted ids. A full build
                    ' sets LastSync to 0, so the message shows whether it is a complete catalogue
                    ' or a delta.
                    If Not String.IsNullOrWhiteSpace(sChangedArticles) Then
                        Me.LastSync = LastSync
                        ' 'D' is the change-tracking delete operation, so only ids of articles
                        ' deleted since LastSync are returned.
                        cmd.CommandText = "select ArticleId from CHANGETABLE(CHANGES Articles, " & LastSync & ") as a where SYS_CHANGE_OPERATION='D'"
                        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While dr.Read
                                cancellationToken.ThrowIfCancellationRequested()
                                DeletedArticleIds.Add(dr.GetInt32(0))
                            End While
                        End Using
                    Else
                        Me.LastSync = 0
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Encodes the whole object with protobuf-net according to the ProtoMember numbers below.
        ''' ToArray returns only the bytes written.
        ''' </summary>
        Public Function ToByteArray() As Byte()
            Using ms As New System.IO.MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, Me)
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>
        ''' These member numbers are the wire contract with the devices and must stay stable.
        ''' </summary>
        <ProtoBuf.ProtoMember(1)>
        Public Property Sizes As New List(Of SizeInfo)
        <ProtoBuf.ProtoMember(2)>
        Public Property Colors As New List(Of ColorInfo)
        <ProtoBuf.ProtoMember(3)>
        Public Property Articles As New List(Of ArticleInfo)
        <ProtoBuf.ProtoMember(4)>
        Public Property NextSync As Long
        <ProtoBuf.ProtoMember(5)>
        Public Property LastSync As Long
        <ProtoBuf.ProtoMember(6)>
        Public Property DeletedArticleIds As New List(Of Integer)

    End Class

    ''' <summary>
    ''' EanNos on the article holds barcodes that have no size/colour or point to a size/colour id
    ''' not registered on this article.
    ''' </summary>
    <ProtoBuf.ProtoContract>
    Public Class ArticleInfo
        <ProtoBuf.ProtoMember(1)>
        Public Property Id As Integer
        <ProtoBuf.ProtoMember(2)>
        Public Property No As String
        <ProtoBuf.ProtoMember(3)>
        Public Property Name As String
        <ProtoBuf.ProtoMember(4)>
        Public Property Price As Decimal
        <ProtoBuf.ProtoMember(5)>
        Public Property Status As ArticleStatusEnum
        <ProtoBuf.ProtoMember(6)>
        Public Property EanNos As New List(Of String)
        ''' <summary>
        ''' The getter builds a new list from the dictionary on every call, so adding to the
        ''' returned list does not change the article. Use AddSizeColor instead.
        ''' </summary>
        <ProtoBuf.ProtoMember(7)>
        Public ReadOnly Property SizeColors As List(Of SizeColorInfo)
            Get
                Return New List(Of SizeColorInfo)(mSizeColors.Values)
            End Get
        End Property
        Private Property mSizeColors As New Dictionary(Of Integer, SizeColorInfo)
        Public Sub AddSizeColor(a As SizeColorInfo)
            mSizeColors.Add(a.SizeColorId, a)
        End Sub
        ''' <summary>
        ''' Example: AddEanNo(0, x) adds x to the article list. AddEanNo(17, x) adds x to
        ''' size/colour 17's list if 17 was registered, otherwise to the article list.
        ''' </summary>
        Public Sub AddEanNo(SizeColorId As Integer, EanNo As String)
            If SizeColorId = 0 Then
                'Ingen størrelse/farve
                EanNos.Add(EanNo)
            Else
                Dim sc As SizeColorInfo
                If mSizeColors.TryGetValue(SizeColorId, sc) Then
                    sc.EanNos.Add(EanNo)
                Else
                    'Ean på et ugyldigt sizecolorid behandles som vare uden farve+størrelse
                    EanNos.Add(EanNo)
                End If
            End If
        End Sub
    End Class

    <ProtoBuf.ProtoContract>
    Public Class SizeColorInfo
        <ProtoBuf.ProtoMember(1)>
        Public Property SizeColorId As Integer

        ''' <summary>
        ''' 0 when the database value was null.
        ''' </summary>
        <ProtoBuf.ProtoMember(2)>
        Public Property SizeId As Integer

        <ProtoBuf.ProtoMember(3)>
        Public Property ColorId As Integer

        <ProtoBuf.ProtoMember(4)>
        Public Property EanNos As List(Of String) = New List(Of String)
    End Class

    <ProtoBuf.ProtoContract>
    Public Class SizeInfo
        ''' <summary>
        ''' Matches SizeColorInfo.SizeId. In a delta, only referenced sizes are present.
        ''' </summary>
        <ProtoBuf.ProtoMember(1)>
        Public Property Id As Integer

        <ProtoBuf.ProtoMember(2)>
        Public Property Name As String
    End Class

    <ProtoBuf.ProtoContract>
    Public Class ColorInfo
        ''' <summary>
        ''' Matches SizeColorInfo.ColorId. In a delta, only referenced colours are present.
        ''' </summary>
        <ProtoBuf.ProtoMember(1)>
        Public Property Id As Integer

        <ProtoBuf.ProtoMember(2)>
        Public Property Name As String
    End Class

    <ProtoBuf.ProtoContract>
    Partial Public Class OrderSerializer
        'Deviceninformationer
        <ProtoBuf.ProtoMember(1)>
        Public Property OrderType As Integer

        ''' <summary>
        ''' Member numbers 1 to 5 identify these device-supplied values on the wire, like the other
        ''' contracts in this file.
        ''' </summary>
        <ProtoBuf.ProtoMember(2)>
        Public Property DateTime As Date

        <ProtoBuf.ProtoMember(3)>
        Public Property EmployeeId As Integer

        <ProtoBuf.ProtoMember(4)>
        Public Property Comment As String

        <ProtoBuf.ProtoMember(5)>
        Public Property DeviceFriendlyName As String

    End Class
End Class
