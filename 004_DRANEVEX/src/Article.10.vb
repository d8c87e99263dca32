' Computes stock figures for an article directly from purchase order lines and sales order lines,
' and finds the next expected purchase delivery. GetAvailiableStock and GetStock each build one
' summing query whose location and size/colour tests switch between an is null test and a
' parameter. Each then opens SqlCon, reads a single scalar and closes the connection again.
' GetNextPurchaseInfo runs a grouped query and fills a NextPurchaseInfo. Dispose releases the
' image, the linked replacement and extra articles, and the connection.
Imports System.ComponentModel
Imports PELLANOR

Partial Public Class Article
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo
    Implements PELLANOR.IActivePassive(Of ArticleStatusEnum)
    Implements IDisposable

#Region "Local variables"
#End Region

#Region "Properties"

    ''' <summary>
    ''' Sums purchase order lines of line type 2 as positive and matching order lines as negative,
    ''' skipping lines whose location is flagged ExemptAvailability.
    ''' </summary>
    Public Function GetAvailiableStock(ByVal LocationID As Integer, ByVal SizeColorID As Integer) As Decimal
        Dim SqlCom As SqlClient.SqlCommand
        Dim Location, SizeColor As String

        SqlCom = SqlCon.CreateCommand
        SqlCom.Parameters.AddWithValue("ArticleID", mID)
        ' An id of 0 becomes an is null test instead of a parameter; e.g. LocationID 0 and
        ' SizeColorID 5 give "LocationID is null" and "SizeColorID=@SizeColorID".
        If LocationID = 0 Then
            Location = " is null"
        Else
            SqlCom.Parameters.AddWithValue("LocationID", LocationID)
            Location = "=@LocationID"
        End If

        If SizeColorID = 0 Then
            SizeColor = " is null"
        Else
            SqlCom.Parameters.AddWithValue("SizeColorID", SizeColorID)
            SizeColor = "=@SizeColorID"
        End If

        ' The left join keeps lines without a location, since their ExemptAvailability is null.
        ' Order type 2 subtracts when invoiced, or when uninvoiced with a template whose
        ' AffectsAvailability is 1 or null, which includes orders without a template. Example:
        ' purchase lines of 10 and 5 and one order line of 3 give 12; no rows give 0 through
        ' isnull.
        SqlCom.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and linetype=2 and articleid=@articleid and purchaseorderlines.LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (ordertype=0 or ordertype=1 or OrderType=3 or (ordertype=2 and invoiceno>0) or (ordertype=2 and (InvoiceNo=0 or InvoiceNo is null) and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or LineType=3) and articleid=@articleid and OrderLines.LocationID{0} and SizeColorID{1}) as p", Location, SizeColor)
        ' The connection is opened without a state check, so it must be closed when this is
        ' called.
        SqlCon.Open()
        ' The scalar result is converted to Decimal on return.
        GetAvailiableStock = SqlCom.ExecuteScalar
        SqlCon.Close()
    End Function

    ''' <summary>
    ''' Returns the stock of the article for the given location and size/color.
    ''' </summary>
    ''' <param name="LocationID">0 for no location, any other number will be used.</param>
    ''' <param name="SizeColorID">0 for no size, any other number will be used.</param>
    ''' <param name="DateTime">Null for current, date for specific</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStock(ByVal LocationID As Integer, ByVal SizeColorID As Integer, ByVal DateTime As Nullable(Of DateTime)) As Decimal
        Dim SqlCom As SqlClient.SqlCommand
        Dim Location, SizeColor As String

        SqlCom = SqlCon.CreateCommand
        SqlCom.Parameters.AddWithValue("ArticleID", mID)
        If LocationID = 0 Then
            Location = " is null"
        Else
            SqlCom.Parameters.AddWithValue("LocationID", LocationID)
            Location = "=@LocationID"
        End If

        If SizeColorID = 0 Then
            SizeColor = " is null"
        Else
            SqlCom.Parameters.AddWithValue("SizeColorID", SizeColorID)
            SizeColor = "=@SizeColorID"
        End If

        ' Unlike GetAvailiableStock, this counts every location, leaves out order type 0, and
        ' never subtracts uninvoiced order type 2 lines. With a date, purchases count up to
        ' purchasedate and sales up to invoicedate, both inclusive.
        If DateTime.HasValue Then
            SqlCom.Parameters.AddWithValue("DateTime", DateTime)
            SqlCom.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines where purchasedate<=@datetime and linetype=2 and articleid=@articleid and LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid where (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) and invoicedate<=@datetime and (LineType=0 or LineType=3) and articleid=@articleid and orderlines.LocationID{0} and SizeColorID{1}) as p", Location, SizeColor)
        Else
            SqlCom.CommandText = String.Format("select isnull(sum([Count]),0) from (Select [count] from purchaseorderlines where linetype=2 and articleid=@articleid and LocationID{0} and SizeColorID{1} union all select -[Count] from orderlines inner join orders on orderlines.orderid=orders.orderid where (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) and (LineType=0 or LineType=3) and articleid=@articleid and orderlines.LocationID{0} and SizeColorID{1}) as p", Location, SizeColor)
        End If
        SqlCon.Open()
        GetStock = SqlCom.ExecuteScalar
        SqlCon.Close()
    End Function

    ''' <summary>
    ''' Returns information about when the next purchase order line that has something to recieve is expected to be delivered
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNextPurchaseInfo(ByVal SizeColorId As Integer) As NextPurchaseInfo
        ' An unsaved article with an id of 0 or less gets an empty result without touching the
        ' database.
        If mID > 0 Then
            Dim returnValue As New NextPurchaseInfo
            Dim SqlCom As SqlClient.SqlCommand
            Dim SqlReader As SqlClient.SqlDataReader

            SqlCom = SqlCon.CreateCommand
            SqlCom.Parameters.AddWithValue("ArticleID", mID)
            ' A size/colour above 0 limits the query to that variant; otherwise lines of every
            ' size/colour are summed together within each delivery group.
            If SizeColorId > 0 Then
                SqlCom.Parameters.AddWithValue("SizeColorID", PELLANOR.ObjectBase.IsNullIDDB(Nothing, SizeColorId))
                ' Groups outstanding lines (ToRecieveAverage above 0, line type not 2, supplier
                ' above 0) by confirmed flag, by whether delivery falls after the order date, and
                ' by delivery date. Confirmed groups sort first, then those delivering after their
                ' order date, then the earliest date; only the top group is read.
                SqlCom.CommandText = "Select top 1 purchaseorders.deliverydate, sum(purchaseorderlines.ToRecieveAverage), isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end from purchaseorderlines inner join purchaseorders on purchaseorderlines.purchaseorderid=purchaseorders.purchaseorderid where supplierid>0 and articleid=@ArticleID and linetype<>2 and [ToRecieveAverage]>0 and SizeColorId=@SizeColorId group by isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate order by isnull(purchaseorders.confirmeddelivery,0) desc, case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate asc"
            Else
                SqlCom.CommandText = "Select top 1 purchaseorders.deliverydate, sum(purchaseorderlines.ToRecieveAverage), isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end from purchaseorderlines inner join purchaseorders on purchaseorderlines.purchaseorderid=purchaseorders.purchaseorderid where supplierid>0 and articleid=@ArticleID and linetype<>2 and [ToRecieveAverage]>0 group by isnull(purchaseorders.confirmeddelivery,0), case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate order by isnull(purchaseorders.confirmeddelivery,0) desc, case when purchaseorders.deliverydate>purchaseorders.orderdate then 0 else 1 end, purchaseorders.deliverydate asc"
            End If

            SqlCon.Open()
            SqlReader = SqlCom.ExecuteReader
            If SqlReader.HasRows Then
                SqlReader.Read()
                returnValue.Count = SqlReader.GetDecimal(1)
                returnValue.Confirmed = SqlReader.GetBoolean(2)

                ' The date is reported only when delivery is confirmed or falls after the order
                ' date. Example: an unconfirmed group whose delivery date equals the order date
                ' gets flag 1, so DateTime stays Nothing while Count and Confirmed are still set.
                If (returnValue.Confirmed OrElse SqlReader.GetInt32(3) = 0) Then
                    returnValue.DateTime = SqlReader.GetDateTime(0)
                End If
            End If
            ' When no group is found, the defaults are returned: no date, count 0, not confirmed.
            SqlReader.Close()
            SqlCon.Close()
            Return returnValue
        End If
        Return New NextPurchaseInfo
    End Function
#End Region

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeat calls do nothing; the flag is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                If mImage IsNot Nothing Then
                    mImage.Dispose()
                End If
                If mReplacementArticle IsNot Nothing Then
                    mReplacementArticle.Dispose()
                End If
                If mExtraArticle IsNot Nothing Then
                    mExtraArticle.Dispose()
                End If
                ' The connection is disposed last, after the image and the linked articles.
                If Not SqlCon Is Nothing Then SqlCon.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
