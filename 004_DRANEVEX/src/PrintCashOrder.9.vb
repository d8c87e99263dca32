' Sizes and places the receipt's item columns and fills loyalty bonus placeholders in receipt
' text. CalculateColumnWidths measures every order line and each column heading with the standard
' font and keeps the widest text per column. It then lays out article number and description from
' the left, and amount, discount, price, unit and count leftward from the right margin, giving the
' description whatever space remains. ReplaceLoyaltyCodes finds placeholders with a regular
' expression and hands each match to ReplaceLoyaltyCodesDelegate, which reads mOrder, so mOrder
' must be set before it is called.
Imports System.Drawing.Printing
Imports System.Drawing
Imports JSBWLib
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports MobilePayment

Partial Public Class PrintCashOrder

    Private Sub CalculateColumnWidths(o As Order, e As Printing.PrintPageEventArgs, Culture As System.Globalization.CultureInfo, rightMargin As Integer, StdFont As System.Drawing.Font)

        If mSetupPrinting.NetReceipt Then
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture)
        Else
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture)
        End If

        mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture), StdFont).Width

        Dim w As Single
        For Each line As OrderLine In o.OrderLines

            w = e.Graphics.MeasureString(line.ArticleNo, StdFont).Width

            If w > mArticleNoWidth Then
                mArticleNoWidth = w
            End If

            w = e.Graphics.MeasureString(line.Count.ToString("0.###", Culture), StdFont).Width

            If w > mCountWidth Then
                mCountWidth = w
            End If

            w = e.Graphics.MeasureString(line.Article.Unit.Name, StdFont).Width

            If w > mUnitWidth Then
                mUnitWidth = w
            End If

            ' Contribution lines are measured by their gross price and amount even on a net
            ' receipt, so the columns fit whichever value the line gets.
            If mSetupPrinting.NetReceipt AndAlso line.VatBase <> VatBase.Contribution Then
                w = e.Graphics.MeasureString(o.GetCurrencyValue(line.NetPrice).ToString("n", Culture), StdFont).Width
                If w > mPriceWidth Then mPriceWidth = w

                w = e.Graphics.MeasureString(o.GetCurrencyValue(line.NetAmount).ToString("n", Culture), StdFont).Width
                If w > mAmountWidth Then mAmountWidth = w
            Else
                w = e.Graphics.MeasureString(o.GetCurrencyValue(line.Price).ToString("n", Culture), StdFont).Width
                If w > mPriceWidth Then mPriceWidth = w

                w = e.Graphics.MeasureString(o.GetCurrencyValue(line.Amount).ToString("n", Culture), StdFont).Width
                If w > mAmountWidth Then mAmountWidth = w
            End If


            ' A zero discount is not measured, so the discount width can stay zero when no line
            ' has one.
            If line.Discount <> 0 Then
                ' The format appends a literal percent sign, for example a discount of 12.5
                ' becomes "12.5%".
                w = e.Graphics.MeasureString(line.Discount.ToString("#.##'%'", Culture), StdFont).Width

                If w > mDiscountWidth Then
                    mDiscountWidth = w
                End If
            End If

        Next

        w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont).Width

        If w > mArticleNoWidth Then
            mArticleNoWidth = w
        End If

        w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont).Width

        If w > mDescriptionWidth Then
            mDescriptionWidth = w
        End If

        w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont).Width

        If w > mCountWidth Then
            mCountWidth = w
        End If

        w = e.Graphics.MeasureString(mPriceText, StdFont).Width

        If w > mPriceWidth Then
            mPriceWidth = w
        End If

        ' The discount heading only widens the column when at least one line has a discount;
        ' otherwise the column is left out of the layout.
        If mDiscountWidth > 0 Then
            w = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont).Width

            If w > mDiscountWidth Then
                mDiscountWidth = w
            End If
        End If

        w = e.Graphics.MeasureString(mAmountText, StdFont).Width

        If w > mAmountWidth Then
            mAmountWidth = w
        End If

        ' Worked example: article width 40, right margin 500, amount 60, no discount, price 50,
        ' unit 20 and count 30 give article 0, description 50, amount 440, price 370, unit 340,
        ' count 300 and a description width of 240.
        Dim pos As Single = 0

        mArticleNoPos = pos
        pos = pos + mArticleNoWidth + 10

        mDescriptionPos = pos

        pos = rightMargin

        ' Amount is right aligned to the margin and gets a wider gap of 20 before it; the other
        ' columns are separated by 10.
        mAmountPos = pos - mAmountWidth
        pos = mAmountPos - 20

        If mDiscountWidth > 0 Then
            mDiscountPos = pos - mDiscountWidth
            pos = mDiscountPos - 10
        End If

        mPricePos = pos - mPriceWidth
        pos = mPricePos - 10

        ' A unit width of zero reserves no unit column and no gap.
        If mUnitWidth > 0 Then
            mUnitPos = pos - mUnitWidth
            pos = mUnitPos - 10
        End If

        mCountPos = pos - mCountWidth
        pos = mCountPos - 10

        ' Description takes the space left between its start and the count column; this goes
        ' negative when the right-hand columns reach past the description start.
        mDescriptionWidth = pos - mDescriptionPos

    End Sub

#Region " Help methods "

    ''' <summary>
    ''' Replace loyalty codes within a string.
    ''' </summary>
    ''' <param name="value">
    ''' String to replace codes in
    ''' </param>
    ''' <returns>
    ''' Converted string.
    ''' </returns>
    Public Function ReplaceLoyaltyCodes(ByVal value As String) As String

        Dim result As String

        ' Matches "%Bonus:CardNo%" or "Gross" or "Spec" followed by digits, dots or commas, such
        ' as "%Bonus:Gross2.5%"; text outside matches is left unchanged.
        result = System.Text.RegularExpressions.Regex.Replace(value, "%Bonus:(CardNo|Gross[0-9.,]+|Spec[0-9.,]+)%",
                                                       AddressOf ReplaceLoyaltyCodesDelegate)

        Return result

    End Function

    ''' <summary>
    ''' Delegate for replace function
    ''' </summary>
    ''' <param name="m">
    ''' RegEx match
    ''' </param>
    ''' <returns>
    ''' Replace value
    ''' </returns>
    Private Function ReplaceLoyaltyCodesDelegate(ByVal m As System.Text.RegularExpressions.Match) As String

        Dim value As String
        Dim displayPercentage As Decimal
        Dim displayNetPercentage As Decimal
        Dim displayVatPercentage As Decimal
        Dim specPercentage As Decimal

        ' Substring(7) removes the seven characters of "%Bonus:", leaving the code with its
        ' closing percent sign.
        If m.Value.Substring(7) = "CardNo%" Then
            ' Card number requested
            ' ---------------------
            Return mOrder.ExternalLoyalty

        ElseIf m.Value.Substring(7).StartsWith("Gross") Then
            ' Display gross amount
            ' --------------------
            If m.Value.Substring(7).Length > 5 Then
                ' Percentage specified
                If Decimal.TryParse(m.Value.Substring(12).TrimEnd("%"), displayPercentage) = True Then
                    ' For "%Bonus:Gross2.5%" the text after position 12 is "2.5%", trimmed to 2.5,
                    ' so an order amount of 400 yields "10.00"; parsing uses the current culture's
                    ' decimal separator.
                    Return (mOrder.Amount * displayPercentage / 100).ToString("0.00")
                Else
                    ' A percentage that does not parse is replaced by a fixed error marker instead
                    ' of throwing.
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If

        ElseIf m.Value.Substring(7).StartsWith("Net") Then
            ' Display net amount
            ' ------------------
            If m.Value.Substring(7).Length > 3 Then
                ' Substring(10) skips "%Bonus:Net" before parsing the percentage.
                If Decimal.TryParse(m.Value.Substring(10).TrimEnd("%"), displayNetPercentage) = True Then
                    Return (mOrder.NetAmount * displayNetPercentage / 100).ToString("0.00")
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If

        ElseIf m.Value.Substring(7).StartsWith("Vat") Then
            ' Display Vat amount
            ' ------------------
            If m.Value.Substring(7).Length > 3 Then
                ' Substring(10) skips "%Bonus:Vat" before parsing the percentage.
                If Decimal.TryParse(m.Value.Substring(10).TrimEnd("%"), displayVatPercentage) = True Then
                    Return (mOrder.VatAmount * displayVatPercentage / 100).ToString("0.00")
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If

        ElseIf m.Value.Substring(7).StartsWith("Spec") Then
            ' Display specification
            ' ---------------------
            If m.Value.Substring(7).Length > 4 Then
                ' Substring(11) skips "%Bonus:Spec", so "%Bonus:Spec10%" parses as 10.
                If Decimal.TryParse(m.Value.Substring(11).TrimEnd("%"), specPercentage) = True Then

                    ' Tab-separated heading row for the basis amount, bonus and VAT bonus columns.
                    value = "Gr.lag" & vbTab & "Bonus" & vbTab & "mva bonus"

                    ' Each VAT specification adds one row; with amount 200, VAT 50 and 10 percent
                    ' the row is "200.00", "20.00", "5.00".
                    For Each spec As VatSpecification In mOrder.VatSpecification
                        value = value & vbCrLf &
                            spec.Amount.ToString("0.00") & vbTab &
                            (spec.Amount * specPercentage / 100).ToString("0.00") & vbTab &
                            (spec.Vat * specPercentage / 100).ToString("0.00")
                    Next

                    ' With no VAT specifications only the heading row is returned.
                    Return value
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If
        Else
            ' Unknown command
            ' ---------------
            Return String.Empty

        End If

    End Function

#End Region

End Class
