' Computes gift card figures directly from the order, payment and serial number tables, running
' one scalar SQL query per call on its own connection. GetBalance subtracts returns and payments
' from the amount sold, and GetSale returns only the amount sold. The gift card article is the one
' set in the setup table, and a card is matched by its serial number. A null or empty number
' returns 0 without touching the database.
Imports System.Data.SqlClient
Imports PELLANOR

Public Class GiftCard
    Public Shared Function GetBalance(GiftCardNo As String) As Decimal
        If String.IsNullOrEmpty(GiftCardNo) Then
            Return 0.0
        Else
            Using SqlCon As New SqlConnection(Database.CurrentDatabase)
                ' The balance is the amount sold, minus returned lines (count < 0), minus cash
                ' payments of type -3, minus deposit payments of type -3 for this card. Each sold
                ' line adds grossamount/[count], its unit price, since one serial number is one
                ' unit. For example, selling 500 with nothing returned, then paying 120 at the
                ' till and 30 on a deposit, gives 500 - 0 - 120 - 30 = 350. isnull makes each term
                ' 0 when nothing matches.
                Dim cmdGiftCard As New SqlCommand("select (select isnull(sum(grossamount/[count]),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join serialnumbers on orderlines.orderlineid=serialnumbers.outid and serialnumbers.outtype=1 where orderlines.articleid=(select top 1 giftcardarticleid from setup) and count>0 and (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) and serialnumber=@GiftCardNo) - (select isnull(sum(grossamount/[count]),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join serialnumbers on orderlines.orderlineid=serialnumbers.inid and serialnumbers.intype=2 where orderlines.articleid=(select top 1 giftcardarticleid from setup) and count<0 and serialnumber=@GiftCardNo)-(select isnull(sum(amount),0) from cashpayments inner join orders on cashpayments.orderid=orders.orderid left join serialnumbers on cashpayments.refid=serialnumbers.serialnumberid where cashpaymenttype=-3 and serialnumber=@GiftCardNo and not (ordertype=2 and invoiceno>0))-(select isnull(sum(amount),0) from depositpayments where depositpaymenttype=-3 and stringref=@GiftCardNo)", SqlCon)
                cmdGiftCard.Parameters.AddWithValue("GiftCardNo", GiftCardNo)
                SqlCon.Open()
                Dim value As Decimal = cmdGiftCard.ExecuteScalar
                SqlCon.Close()
                Return value
            End Using
        End If
    End Function
    Public Shared Function GetSale(GiftCardNo As String) As Decimal
        If String.IsNullOrEmpty(GiftCardNo) Then
            Return 0.0
        Else
            Using SqlCon As New SqlConnection(Database.CurrentDatabase)
                ' This is the same expression as the first term of GetBalance, so GetSale minus
                ' GetBalance equals what has been returned or spent.
                Dim cmdGiftCard As New SqlCommand("select (select isnull(sum(grossamount/[count]),0) from orderlines inner join orders on orderlines.orderid=orders.orderid left join serialnumbers on orderlines.orderlineid=serialnumbers.outid and serialnumbers.outtype=1 where orderlines.articleid=(select top 1 giftcardarticleid from setup) and count>0 and (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) and serialnumber=@GiftCardNo)", SqlCon)
                cmdGiftCard.Parameters.AddWithValue("GiftCardNo", GiftCardNo)
                SqlCon.Open()
                Dim value As Decimal = cmdGiftCard.ExecuteScalar
                SqlCon.Close()
                Return value
            End Using
        End If
    End Function
End Class
