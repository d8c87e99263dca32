''' <summary>
''' Computes gift card amounts from order lines, cash payments and deposit payments matched by the
''' card's serial number, with the gift card article taken from the first Setup row. Each call opens
''' its own connection from the current database string and returns one scalar.
''' </summary>
Public Class GiftCard
    Public Shared Function GetBalance(ByVal GiftCardNo As String) As Decimal 'Saldo
        ' A null or empty number returns 0 without querying.
        If String.IsNullOrEmpty(GiftCardNo) Then Return 0
        Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' The balance is the amount sold, minus the amount returned, minus the amounts paid
            ' with the card on orders and on deposits. Each part is wrapped in isnull(...,0) so a
            ' missing part counts as 0. Dividing grossamount by count gives a per-unit amount, so
            ' one card from a line of two sold for 1000 adds 500. Example: a card sold for 500
            ' with one payment of 200 gives 500 - 0 - 200 - 0 = 300.
            Dim cm As New SqlClient.SqlCommand("select " &
                "(select isnull(sum(grossamount/[count]),0) " &
                "from orderlines inner join orders on orderlines.orderid=orders.orderid " &
                "left join serialnumbers on orderlines.orderlineid=serialnumbers.outid and serialnumbers.outtype=1 " &
                "where orderlines.articleid=(select top 1 giftcardarticleid from setup) " &
                "and count>0 and (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) " &
                "and serialnumber=@GiftCardNo) " &
                "- " &
                "(select isnull(sum(grossamount/[count]),0) " &
                "from orderlines inner join orders on orderlines.orderid=orders.orderid " &
                "left join serialnumbers on orderlines.orderlineid=serialnumbers.inid and serialnumbers.intype=2 " &
                "where orderlines.articleid=(select top 1 giftcardarticleid from setup) " &
                "and count<0 " &
                "and serialnumber=@GiftCardNo)" &
                "-" &
                "(select isnull(sum(amount),0) " &
                "from cashpayments inner join orders on cashpayments.orderid=orders.orderid " &
                "left join serialnumbers on cashpayments.refid=serialnumbers.serialnumberid " &
                "where cashpaymenttype=-3" &
                " and serialnumber=@GiftCardNo" &
                " and not (ordertype=2 and invoiceno>0))" &
                "-" &
                "(select isnull(sum(amount),0) from depositpayments " &
                "where depositpaymenttype=-3" &
                " and stringref=@GiftCardNo)", cn)
            cm.Parameters.AddWithValue("GiftCardNo", GiftCardNo)
            cn.Open()
            ' The isnull wrappers keep every part from being NULL, so the scalar converts to a
            ' Decimal.
            Dim Result As Decimal = cm.ExecuteScalar
            cn.Close()
            Return Result
        End Using
    End Function
    Public Shared Function GetSale(ByVal GiftCardNo As String) As Decimal
        If String.IsNullOrEmpty(GiftCardNo) Then Return 0
        Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Only the sold-amount part of the balance query: the card's value when sold, with no
            ' returns or payments subtracted.
            Dim cm As New SqlClient.SqlCommand("select " &
                "(select isnull(sum(grossamount/[count]),0) " &
                "from orderlines inner join orders on orderlines.orderid=orders.orderid " &
                "left join serialnumbers on orderlines.orderlineid=serialnumbers.outid and serialnumbers.outtype=1 " &
                "where orderlines.articleid=(select top 1 giftcardarticleid from setup) " &
                "and count>0 and (ordertype=1 or ordertype=3 or (ordertype=2 and invoiceno>0)) " &
                "and serialnumber=@GiftCardNo)", cn)
            cm.Parameters.AddWithValue("GiftCardNo", GiftCardNo)
            cn.Open()
            Dim Result As Decimal = cm.ExecuteScalar
            cn.Close()
            Return Result
        End Using
    End Function
End Class
