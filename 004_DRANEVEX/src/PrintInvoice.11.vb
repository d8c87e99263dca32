' Measures every column of an invoice table and then fixes its x-positions, working leftward from
' the right margin. CalculateColumnWidths first widens each width field to fit the largest
' formatted value on any order line, then widens the fields again to fit the column headers, and
' finally turns the widths into positions. Price and amount text and values switch between gross
' and net figures according to the VAT settings. The width and position fields are shared class
' state, and this method is what fills them in.
Partial Public Class PrintInvoice

#Region "Members - Orders"

#End Region

#Region "Members - Columns"

    'Artiklar

    'Beskrivning

    'Antal

    'Enhet

    'Pris

    'Rabatt

    'Summa

    'Serienummer

    'Moms

#End Region

    ''' <summary>
    ''' Requires a non-empty orders list, since orders(0) decides the price headers. Widths are only
    ''' ever raised here and never reset, so any value already in a width field acts as a minimum.
    ''' </summary>
    Private Sub CalculateColumnWidths(ByVal orders As List(Of Order), ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal Culture As Globalization.CultureInfo, ByVal rightMargin As Integer)
        Dim width As Single
        Dim zeroDiscountRows As Boolean
        Dim totalAmount As Decimal
        Dim cus As Integer
        Dim pos As Single

        ' The header text follows the first order's customer, while each line's measured values
        ' below follow their own order's customer.
        If mSetupPrinting.InvoiceWithVat OrElse orders(0).GetCustomer.InvoiceWithVat Then
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture)
        Else
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture)
        End If

        'Initilize text width to serial no column
        mSerialNoTextWidth = CSng(e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture), StdFont).Width)

        ' The unit cache is filled before the loop and cleared in Finally, so it is emptied even
        ' when measuring throws.
        PELLANOR.Cache(Of Unit).FillCache(New PELLANOR.SmartList(Of Unit)(True))
        Try
            For Each currentOrder As Order In orders
                For Each ol As OrderLine In currentOrder.OrderLines
                    'Artikelnr
                    width = e.Graphics.MeasureString(ol.ArticleNo, LineFont).Width
                    If width > mArticleNoWidth Then mArticleNoWidth = width

                    'Antal
                    width = e.Graphics.MeasureString(ol.Count.ToString("0.###", Culture), StdFont).Width
                    If width > mCountWidth Then mCountWidth = width

                    'Enhet
                    width = e.Graphics.MeasureString(ol.Article.Unit.Name, StdFont).Width
                    If width > mUnitWidth Then mUnitWidth = width

                    'Pris och summa
                    If mSetupPrinting.InvoiceWithVat OrElse currentOrder.GetCustomer.InvoiceWithVat OrElse ol.VatBase = Global.DRANEVEX.VatBase.Contribution Then
                        width = e.Graphics.MeasureString(currentOrder.GetCurrencyValue(ol.Price).ToString("n", Culture), StdFont).Width
                        If width > mPriceWidth Then mPriceWidth = width

                        width = e.Graphics.MeasureString(currentOrder.GetCurrencyValue(ol.Amount).ToString("n", Culture), StdFont).Width
                        If width > mAmountWidth Then mAmountWidth = width
                    Else
                        width = e.Graphics.MeasureString(currentOrder.GetCurrencyValue(ol.NetPrice).ToString("n", Culture), StdFont).Width
                        If width > mPriceWidth Then mPriceWidth = width

                        width = e.Graphics.MeasureString(currentOrder.GetCurrencyValue(ol.NetAmount).ToString("n", Culture), StdFont).Width
                        If width > mAmountWidth Then mAmountWidth = width
                    End If

                    'Rabatt
                    If ol.Discount <> 0 Then
                        width = e.Graphics.MeasureString(ol.Discount.ToString("#.##'%'", Culture), StdFont).Width
                        If width > mDiscountWidth Then mDiscountWidth = width
                    Else
                        zeroDiscountRows = True
                    End If
                Next

                ' Order totals also need room in the amount column, either when lines are grouped
                ' away or when there are several orders.
                If currentOrder.Customer.GroupInvoiceWithoutLines OrElse mOrders.Count > 1 Then
                    width = e.Graphics.MeasureString(currentOrder.GetCurrencyValue(currentOrder.Amount).ToString("n", Culture), StdFont).Width
                    If width > mAmountWidth Then mAmountWidth = width
                End If

                ' This keeps a running total per customer, so orders must arrive grouped by
                ' customer, because the sum resets only when the ID changes. Example: customer 5
                ' with orders of 100 and 250 measures 100 and then 350 in bold, and a following
                ' customer 7 starts again from its first order.
                If mMultipleCustomers Then
                    If currentOrder.Customer.ID <> cus Then totalAmount = 0
                    cus = currentOrder.Customer.ID
                    totalAmount += currentOrder.Amount
                    width = e.Graphics.MeasureString(currentOrder.GetCurrencyValue(totalAmount).ToString("n", Culture), BldFont).Width
                    If width > mAmountWidth Then mAmountWidth = width
                End If
            Next
        Catch
            Throw
        Finally
            PELLANOR.Cache(Of Unit).ClearCache()
        End Try

        ' A discount column exists only if some line has a discount, or if zero-discount rows
        ' exist and the placeholder text is non-empty.
        If zeroDiscountRows AndAlso mSetupPrinting.InvoiceZeroDiscountString <> String.Empty Then
            width = e.Graphics.MeasureString(mSetupPrinting.InvoiceZeroDiscountString, StdFont).Width
            If width > mDiscountWidth Then mDiscountWidth = width
        End If

        'Rubriker
        'Artikelnr
        width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont).Width
        If width > mArticleNoWidth Then mArticleNoWidth = width

        'Beskrivning
        width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont).Width
        If width > mDescriptionWidth Then mDescriptionWidth = width

        'Antal
        width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont).Width
        If width > mCountWidth Then mCountWidth = width

        'Pris
        width = e.Graphics.MeasureString(mPriceText, StdFont).Width
        If width > mPriceWidth Then mPriceWidth = width

        'Rabatt
        If mDiscountWidth > 0 Then
            width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont).Width
            If width > mDiscountWidth Then mDiscountWidth = width
        End If

        'Summa
        width = e.Graphics.MeasureString(mAmountText, StdFont).Width
        If width > mAmountWidth Then mAmountWidth = width

        'Kolumner
        pos = 0

        'Artiklar
        mArticleNoPos = pos
        ' The article number sits at the left edge with a 10-unit gap, and the description starts
        ' right after it and takes whatever width remains.
        pos += mArticleNoWidth + 10

        'Beskrivning
        mDescriptionPos = pos
        'mDescriptionWidth beräknas sedan

        'Hantera kolumner i stigande ordning - Moms
        pos = rightMargin
        ' Columns are placed from the right margin leftward, each one at its width plus a gap.
        ' Example: margin 700, VAT width 14, amount 60, no discount, price 50, unit 30 and count
        ' 20 give VAT 686, amount 616, price 546, unit 506 and count 476, leaving the description
        ' to end at 466.
        If mVatSpecification.Count > 1 Then
            mVatWidth = CSng(e.Graphics.MeasureString("25", StdFont).Width)
            mVatPos = pos - mVatWidth
            pos = mVatPos - 10
        End If

        'Hantera kolumner i stigande ordning - Summa
        mAmountPos = pos - mAmountWidth
        ' The amount column is the only one that gets a 20-unit gap to its left neighbour.
        pos = mAmountPos - 20

        'Hantera kolumner i stigande ordning - Rabatt
        If mDiscountWidth > 0 Then
            mDiscountPos = pos - mDiscountWidth
            pos = mDiscountPos - 10
        End If

        'Hantera kolumner i stigande ordning - Pris
        mPricePos = pos - mPriceWidth
        pos = mPricePos - 10

        'Hantera kolumner i stigande ordning - Enhet
        If mUnitWidth > 0 Then
            mUnitPos = pos - mUnitWidth
            pos = mUnitPos - 10
        End If

        'Hantera kolumner i stigande ordning - Antal
        mCountPos = pos - mCountWidth
        pos = mCountPos - 10

        'Hantera kolumner i stigande ordning - Beskrivningar
        mDescriptionWidth = pos - mDescriptionPos
    End Sub

    Public Delegate Sub StatusChangedEventHandler(ByVal Status As String)

End Class
