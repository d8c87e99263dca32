' Reads stock figures and the next expected delivery for an article straight from the database,
' and releases the objects the article owns when it is disposed. Each stock method builds one
' parameterised SQL sum for mID: purchase line counts minus order line counts. A LocationID or
' SizeColorID of 0 becomes an "is null" filter instead of a parameter. Every query method opens
' SqlCon, runs a single command and closes it again, so SqlCon has to be closed when the method is
' called. GetNextPurchaseInfo reads one grouped purchase row into a NextPurchaseInfo.
Imports PELLANOR.LocalizedResourcesHelper

Partial Public Class Article
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo
    Implements PELLANOR.IActivePassive(Of ArticleStatusEnum)
    Implements IDisposable

    ''' <summary>
    ''' Returns the available stock on a given location. Note that this information is live and only the live data should be used when the user wants to buy something. 
    ''' </summary>
    ''' <param name="LocationID"></param>
    ''' <param name="SizeColorID"></param>
    ''' <returns>Available number of articles on a given location</returns>
    ''' <remarks></remarks>
    Function GetStock(ByVal LocationID As Integer, ByVal SizeColorID As Integer) As Decimal
        ' The command comes from the shared SqlCon, so it runs on the connection opened further
        ' down in this method.
        Dim SqlComm As SqlClient.SqlCommand
        SqlComm = SqlCon.CreateCommand
        SqlComm.Parameters.AddWithValue("ArticleID", mID)

        Dim locationFilter As String
        ' Zero means "no location", not "all locations". No parameter is added and the filter
        ' becomes "LocationID is null", so GetStock(0, 5) counts only lines that have no location
        ' and size/colour 5.
        If Not LocationID = 0 Then
            SqlComm.Parameters.AddWithValue("LocationID", LocationID)
            locationFilter = "=@LocationID"
        Else
            locationFilter = " is null"
        End If

        Dim sizeColorFilter As String
        ' Same zero rule for size/colour: SizeColorID 0 matches only lines whose SizeColorID is
        ' null, never every variant.
        If Not SizeColorID = 0 Then
            SqlComm.Parameters.AddWithValue("SizeColorID", SizeColorID)
            sizeColorFilter = "=@SizeColorID"
        Else
            sizeColorFilter = " is null"
        End If

        ' Purchase lines with linetype 2 add their Count. Order lines with LineType 0 or 3
        ' subtract theirs when the order type is 1 or 3, or when it is 2 and has an invoice number
        ' above 0. Union all keeps rows with equal counts that plain union would merge. Isnull
        ' returns 0 when nothing matches. Example: purchase lines of 10 and 4 with one invoiced
        ' sale of 3 give 11.
        SqlComm.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines where linetype=2 and articleid=@articleid and LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid where (ordertype=1 or OrderType=3 or (ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3) and articleid=@articleid and OrderLines.LocationID{0} and SizeColorID{1}) as p", locationFilter, sizeColorFilter)

        SqlCon.Open()

        ' Because the query wraps the sum in isnull, ExecuteScalar never returns DBNull here and
        ' CDec always receives a number.
        Dim stock As Decimal = CDec(SqlComm.ExecuteScalar)
        SqlCon.Close()
        Return stock
    End Function

    ''' <summary>
    ''' Like GetStock, but any line whose location has ExemptAvailability set to a non-zero value is
    ''' left out. The left joins keep lines that have no location row or a null flag. Beyond the
    ''' GetStock orders, it also subtracts order type 0 and uninvoiced type 2 orders whose
    ''' template's AffectsAvailability is 1 or null, so reservations reduce the result before they
    ''' are invoiced.
    ''' </summary>
    Function GetAvailiableStock(ByVal LocationID As Integer, ByVal SizeColorID As Integer) As Decimal
        Dim SqlComm As SqlClient.SqlCommand
        SqlComm = SqlCon.CreateCommand
        SqlComm.Parameters.AddWithValue("ArticleID", mID)

        Dim locationFilter As String
        If Not LocationID = 0 Then
            SqlComm.Parameters.AddWithValue("LocationID", LocationID)
            locationFilter = "=@LocationID"
        Else
            locationFilter = " is null"
        End If

        Dim sizeColorFilter As String
        If Not SizeColorID = 0 Then
            SqlComm.Parameters.AddWithValue("SizeColorID", SizeColorID)
            sizeColorFilter = "=@SizeColorID"
        Else
            sizeColorFilter = " is null"
        End If

        ' Example: 10 purchased into a normal location, 2 invoiced and 3 on an uninvoiced type 2
        ' order whose template has no AffectsAvailability value give 5, where GetStock returns 8.
        SqlComm.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and linetype=2 and articleid=@articleid and purchaseorderlines.LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (ordertype=0 or ordertype=1 or OrderType=3 or (ordertype=2 and invoiceno>0) or (ordertype=2 and (InvoiceNo=0 or InvoiceNo is null) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or LineType=3) and articleid=@articleid and OrderLines.LocationID{0} and SizeColorID{1}) as p", locationFilter, sizeColorFilter)

        SqlCon.Open()

        Dim stock As Decimal = CDec(SqlComm.ExecuteScalar)
        SqlCon.Close()
        Return stock
    End Function

    ''' <summary>
    ''' Returns the stock available on a the given point in time for the given location. Multiple locations may be retrieved. Returned data from this function is only valid on the given point in time, dependent on what orders and purchases that has been executed up to that point.
    ''' Note that this information is subject to inaccuracy if data is given with seconds and milliseconds. The database contains only minute precision. Input this with precision minutes or less. 
    ''' </summary>
    ''' <param name="LocationID"></param>
    ''' <param name="SizeColorID"></param>
    ''' <param name="DateTime"></param>
    ''' <returns>Calculated stock at the given date and time. Data after the given date and time is not considered</returns>
    ''' <remarks></remarks>
    Function GetStock(ByVal LocationID As Integer, ByVal SizeColorID As Integer, ByVal [DateTime] As Date?) As Decimal
        Dim SqlComm As SqlClient.SqlCommand
        SqlComm = SqlCon.CreateCommand
        SqlComm.Parameters.AddWithValue("ArticleID", mID)

        Dim locationFilter As String
        If Not LocationID = 0 Then
            SqlComm.Parameters.AddWithValue("LocationID", LocationID)
            locationFilter = "=@LocationID"
        Else
            locationFilter = " is null"
        End If

        Dim sizeColorFilter As String
        If Not SizeColorID = 0 Then
            SqlComm.Parameters.AddWithValue("SizeColorID", SizeColorID)
            sizeColorFilter = "=@SizeColorID"
        Else
            sizeColorFilter = " is null"
        End If

        ' Without a date the query is the same as the undated GetStock. With a date, purchases are
        ' cut at purchasedate and sales at invoicedate, both inclusive.
        If [DateTime].HasValue Then
            SqlComm.Parameters.AddWithValue("DateTime", [DateTime])
            ' An order line whose invoicedate is null fails the "<=" comparison and drops out, so
            ' in this variant only orders that carry an invoice date reduce the stock.
            SqlComm.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines where purchasedate<=@datetime and linetype=2 and articleid=@articleid and LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid where (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) and invoicedate<=@datetime and (LineType=0 or LineType=3) and articleid=@articleid and orderlines.LocationID{0} and SizeColorID{1}) as p", locationFilter, sizeColorFilter)
        Else
            SqlComm.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines where linetype=2 and articleid=@articleid and LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid where (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3) and articleid=@articleid and orderlines.LocationID{0} and SizeColorID{1}) as p", locationFilter, sizeColorFilter)
        End If


        SqlCon.Open()

        Dim stock As Decimal = CDec(SqlComm.ExecuteScalar)
        SqlCon.Close()
        Return stock
    End Function

    Public Function GetNextPurchaseInfo(SizeColorId As Integer) As NextPurchaseInfo
        ' An unsaved article (mID 0 or less) skips the query and gets an empty result: DateTime
        ' Nothing, Count 0, Confirmed False.
        If mID > 0 Then
            Dim npi As New NextPurchaseInfo

            Dim SqlReader As SqlClient.SqlDataReader = Nothing
            Dim SqlComm As SqlClient.SqlCommand
            SqlComm = SqlCon.CreateCommand
            SqlComm.Parameters.AddWithValue("ArticleID", mID)

            ' A SizeColorId of 0 or below leaves out the size/colour filter and sums open
            ' purchases across all variants of the article.
            If SizeColorId > 0 Then
                SqlComm.Parameters.AddWithValue("SizeColorID", PELLANOR.ObjectBase.IsNullIDDB(Nothing, SizeColorId))
                ' Open purchase lines (supplier set, linetype not 2, ToRecieveAverage above 0) are
                ' grouped by delivery date, confirmed flag and whether delivery falls after the
                ' order date. Sorting puts confirmed groups first, then groups delivering after
                ' the order date, then the earliest date, and top 1 takes that group. A confirmed
                ' group due later therefore wins over an unconfirmed group due sooner.
                SqlComm.CommandText = "Select top 1 purchaseorders.deliverydate, sum(purchaseorderlines.ToRecieveAverage), isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end from purchaseorderlines inner join purchaseorders on purchaseorderlines.purchaseorderid=purchaseorders.purchaseorderid where supplierid>0 and articleid=@ArticleID and linetype<>2 and [ToRecieveAverage]>0 and SizeColorId=@SizeColorId group by isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate order by isnull(purchaseorders.confirmeddelivery,0) desc, case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate asc"
            Else
                SqlComm.CommandText = "Select top 1 purchaseorders.deliverydate, sum(purchaseorderlines.ToRecieveAverage), isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end from purchaseorderlines inner join purchaseorders on purchaseorderlines.purchaseorderid=purchaseorders.purchaseorderid where supplierid>0 and articleid=@ArticleID and linetype<>2 and [ToRecieveAverage]>0 group by isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate order by isnull(purchaseorders.confirmeddelivery,0) desc, case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate asc"
            End If


            SqlCon.Open()
            SqlReader = SqlComm.ExecuteReader
            ' At most one row can come back, so one Read after HasRows is enough. With no open
            ' purchases the defaults from New stay in place.
            If SqlReader.HasRows Then
                SqlReader.Read()
                npi.Count = SqlReader.GetDecimal(1)
                npi.Confirmed = SqlReader.GetBoolean(2)
                ' Count and Confirmed are always filled from the row. The date is only reported
                ' when the delivery is confirmed or falls after the order date (column 3 = 0). An
                ' unconfirmed date on or before the order date leaves DateTime as Nothing.
                If npi.Confirmed OrElse SqlReader.GetInt32(3) = 0 Then
                    npi.DateTime = SqlReader.GetDateTime(0)
                End If
            End If
            SqlReader.Close()
            SqlCon.Close()

            Return npi
        Else
            Return New NextPurchaseInfo
        End If
    End Function

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes a second Dispose call a no-op. Managed members are released only when
        ' disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                ' The null-conditional calls skip members that were never created, for example an
                ' image that was never loaded.
                Me.mImage?.Dispose()
                Me.mReplacementArticle?.Dispose()
                Me.mExtraArticle?.Dispose()
                Me.SqlCon?.Dispose()
            End If
        End If
        ' The flag is set whether disposing is True or False, so later calls do nothing either
        ' way.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs the full managed cleanup with disposing = True.
        Dispose(True)
    End Sub
#End Region


End Class
