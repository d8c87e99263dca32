' Works out where the columns of a printed order go, and fills loyalty placeholders in receipt
' text with values from the order. CalculateColumnWidths measures the header captions and every
' order line with the page's Graphics and font. It then lays the columns out from the right margin
' leftward, and Description takes whatever space is left. The widths, positions and caption texts
' are kept in member fields for the rest of the class to draw with. ReplaceLoyaltyCodes evaluates
' each match against mOrder, so mOrder must be set before it runs.
Imports System.Text.RegularExpressions
Imports DRANEVEX.BusinessLogic

Partial Public Class PrintCashOrder

#Region "Fields"

#End Region

#Region "Calculate positions"

    ''' <summary>
    ''' Each width field keeps the larger of its current value and every width measured here, so the
    ''' result builds on what the fields already hold.
    ''' </summary>
    Private Sub CalculateColumnWidths(o As Order, e As System.Drawing.Printing.PrintPageEventArgs, Culture As System.Globalization.CultureInfo, rightMargin As Integer, StdFont As System.Drawing.Font)
        Dim width As Single
        Dim pos As Single

        'Find column widths
        If mSetupPrinting.NetReceipt = True Then
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture)
        Else
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture)
        End If

        mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture), StdFont).Width

        For Each ol As OrderLine In o.OrderLines
            width = e.Graphics.MeasureString(ol.ArticleNo, StdFont).Width
            If width > mArticleNoWidth Then
                mArticleNoWidth = width
            End If

            width = e.Graphics.MeasureString(ol.Count.ToString("0.###", Culture), StdFont).Width
            If width > mCountWidth Then
                mCountWidth = width
            End If

            width = e.Graphics.MeasureString(ol.Article.Unit.Name, StdFont).Width
            If width > mUnitWidth Then
                mUnitWidth = width
            End If

            ' Gross values are measured when the receipt is not net or when the line's VatBase is
            ' Contribution; otherwise the net price and amount are measured. This keeps each
            ' column as wide as the figures that will be printed in it.
            If mSetupPrinting.NetReceipt = False OrElse ol.VatBase = VatBase.Contribution Then
                width = e.Graphics.MeasureString(o.GetCurrencyValue(ol.Price).ToString("n", Culture), StdFont).Width
                If width > mPriceWidth Then
                    mPriceWidth = width
                End If
                width = e.Graphics.MeasureString(o.GetCurrencyValue(ol.Amount).ToString("n", Culture), StdFont).Width
                If width > mAmountWidth Then
                    mAmountWidth = width
                End If
            Else
                width = e.Graphics.MeasureString(o.GetCurrencyValue(ol.NetPrice).ToString("n", Culture), StdFont).Width
                If width > mPriceWidth Then
                    mPriceWidth = width
                End If
                width = e.Graphics.MeasureString(o.GetCurrencyValue(ol.NetAmount).ToString("n", Culture), StdFont).Width
                If width > mAmountWidth Then
                    mAmountWidth = width
                End If
            End If

            ' The discount column only gets a width when some line has a nonzero discount; without
            ' one, the Discount caption is not measured and the column is left out.
            If ol.Discount <> 0 Then
                ' The quotes make the percent sign literal, so the value is not multiplied by 100.
                ' For example, 12.5 formats as "12.5%".
                width = e.Graphics.MeasureString(ol.Discount.ToString("#.##'%'", Culture), StdFont).Width
                If width > mDiscountWidth Then
                    mDiscountWidth = width
                End If
            End If
        Next

        width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont).Width
        If width > mArticleNoWidth Then
            mArticleNoWidth = width
        End If
        width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont).Width
        If width > mDescriptionWidth Then
            mDescriptionWidth = width
        End If
        width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont).Width
        If width > mCountWidth Then
            mCountWidth = width
        End If
        width = e.Graphics.MeasureString(mPriceText, StdFont).Width
        If width > mPriceWidth Then
            mPriceWidth = width
        End If
        ' The Discount caption is measured only if a line discount already gave the column a
        ' width.
        If mDiscountWidth > 0 Then
            width = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont).Width
            If width > mDiscountWidth Then
                mDiscountWidth = width
            End If
        End If
        width = e.Graphics.MeasureString(mAmountText, StdFont).Width
        If width > mAmountWidth Then
            mAmountWidth = width
        End If

        'Calculate column positions
        pos = 0
        mArticleNoPos = pos
        pos += mArticleNoWidth + 10
        mDescriptionPos = pos
        ' Columns are placed right to left. For example, with rightMargin 500, amount 60, discount
        ' 30, price 50, no unit, count 20 and article 40: amount starts at 440, discount at 390,
        ' price at 330 and count at 300. Description starts at 50 and is 240 wide.
        pos = rightMargin
        mAmountPos = pos - mAmountWidth
        pos = mAmountPos - 20
        If mDiscountWidth > 0 Then
            mDiscountPos = pos - mDiscountWidth
            pos = mDiscountPos - 10
        End If
        mPricePos = pos - mPriceWidth
        pos = mPricePos - 10
        ' No caption is measured for Unit, so this column appears only when a unit name measured
        ' wider than zero.
        If mUnitWidth > 0 Then
            mUnitPos = pos - mUnitWidth
            pos = mUnitPos - 10
        End If
        mCountPos = pos - mCountWidth
        pos = mCountPos - 10
        ' Description gets whatever space lies between its start and the count column, less a gap
        ' of 10.
        mDescriptionWidth = pos - mDescriptionPos
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Only CardNo, or Gross or Spec followed by digits, dots or commas, matches the pattern; the
    ''' delegate builds each replacement.
    ''' </summary>
    Public Function ReplaceLoyaltyCodes(value As String) As String
        ' Replaces %Bonus:CardNo% with ExternalLoyalty
        ' Replaces %Bonus:Gross21%, % rates with calculated loyalty points (gross)
        '7.1.7.-Replaces %Bonus:Spec21.3%, % rates with calculated loyalty points (specifikasjonslinje for %bonus i samme grunnlag som salget)
        Return Regex.Replace(value, "%Bonus:(CardNo|Gross[0-9.,]+|Spec[0-9.,]+)%", AddressOf ReplaceLoyaltyCodesDelegate)
    End Function

    Private Function ReplaceLoyaltyCodesDelegate(m As Match) As String
        ' Substring(7) removes "%Bonus:" but keeps the closing percent sign, so the comparison
        ' includes it.
        If m.Value.Substring(7) = "CardNo%" Then
            Return mOrder.ExternalLoyalty
        ElseIf m.Value.Substring(7).StartsWith("Gross") Then
            If m.Value.Substring(7).Length > 5 Then
                Dim rate As Decimal
                ' Index 12 skips "%Bonus:Gross", and the trailing % is trimmed. For example,
                ' "%Bonus:Gross2.5%" gives rate 2.5, and an order amount of 1000 prints 25.00. The
                ' parse uses the current culture, and a failed parse returns an error marker
                ' instead.
                If Decimal.TryParse(m.Value.Substring(12).TrimEnd(New Char() {"%"c}), rate) Then
                    Return (mOrder.Amount * rate / 100D).ToString("0.00")
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If
        ElseIf m.Value.Substring(7).StartsWith("Net") Then
            If m.Value.Substring(7).Length > 3 Then
                Dim rate As Decimal
                If Decimal.TryParse(m.Value.Substring(10).TrimEnd(New Char() {"%"c}), rate) Then
                    Return (mOrder.NetAmount * rate / 100D).ToString("0.00")
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If
        ElseIf m.Value.Substring(7).StartsWith("Vat") Then
            If m.Value.Substring(7).Length > 3 Then
                Dim rate As Decimal
                If Decimal.TryParse(m.Value.Substring(10).TrimEnd(New Char() {"%"c}), rate) Then
                    Return (mOrder.VatAmount * rate / 100D).ToString("0.00")
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If
        ElseIf m.Value.Substring(7).StartsWith("Spec") Then
            If m.Value.Substring(7).Length > 4 Then
                Dim rate As Decimal
                ' Index 11 skips "%Bonus:Spec" to reach the rate.
                If Decimal.TryParse(m.Value.Substring(11).TrimEnd(New Char() {"%"c}), rate) Then
                    ' This builds a tab-separated table: a header row, then one CRLF-separated row
                    ' per VAT specification with its base amount, the bonus on that amount and the
                    ' bonus on its VAT. For example, base 200, VAT 50 and rate 3 give "200.00",
                    ' "6.00" and "1.50".
                    Dim specBonus As String = "Gr.lag" & vbTab & "Bonus" & vbTab & "mva bonus"
                    For Each vs As VatSpecification In mOrder.VatSpecification
                        specBonus &= vbCrLf & vs.Amount.ToString("0.00") & vbTab &
                            (vs.Amount * rate / 100D).ToString("0.00") & vbTab &
                            (vs.Vat * rate / 100D).ToString("0.00")
                    Next
                    Return specBonus
                Else
                    Return "* Feil verdi *"
                End If
            Else
                Return "* Ukjent *"
            End If
        Else
            Return String.Empty
        End If
    End Function

#End Region

End Class
