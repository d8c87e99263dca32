' Draws the closing footer of an invoice page from state shared across the partial class: the
' first order in mOrders, the VAT breakdown in mVatSpecification, the net, VAT and gross totals,
' the setup objects and the StdFont, BldFont and LrgFont fonts. The function first works out where
' the footer must start. It then checks that the footer and any centred invoice or factoring text
' fit below the body already printed, and returns True before drawing anything when they do not,
' so the caller can move to a new page. Otherwise it draws the bank details, VAT lines and totals
' side by side from the same top line, then a due date row, and returns False by falling off the
' end.
Partial Public Class PrintInvoice


    ''' <summary>
    ''' LastTextY is where the body printed so far ends, and BtmMargin is the bottom of the
    ''' printable area. RightMargin serves both as the wrap width for measured text and as the right
    ''' edge from which the total columns are placed. mOrders must hold at least one order, since
    ''' every currency, factoring and date decision reads mOrders(0). Most sections reset TextY to a
    ''' fixed top rather than carrying it on, so the bank, VAT and total blocks overlap vertically
    ''' and sit in separate horizontal columns.
    ''' </summary>
    Private Function mPrintFooterNoGiro2(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal LastTextY As Integer, ByVal BtmMargin As Integer, ByVal RightMargin As Single, ByVal Culture As System.Globalization.CultureInfo) As Boolean
        ' Print footer
        ' BtmMargin = Printable area
        ' LastTextY = Height of the document
        ' Calculate total height of footer
        ' Check if enough space to print footer or if new page is required

        Dim FooterHeight As Integer = BtmMargin - (StdFont.GetHeight(e.Graphics) * 3) - BldFont.GetHeight(e.Graphics) - 10
        ' The space reserved below FooterHeight covers two standard lines for sum and VAT, one
        ' bold line for the total, one standard line for the due date and a 10-unit gap. With
        ' BtmMargin 1000, a standard line of 15 and a bold line of 17, FooterHeight is 1000 - 45 -
        ' 17 - 10 = 928, and a body ending below 928 forces a new page before anything is drawn.
        If LastTextY > FooterHeight Then Return True

        Dim TextY As Integer = FooterHeight
        ' When the order has an exchange rate, some VAT and several VAT entries, an extra
        ' three-line band is drawn above FooterHeight, so any centred text must end higher. With
        ' the numbers above, TextY becomes 928 - 45 - 5 = 878.
        If mOrders(0).ExchangeRate <> 0 AndAlso mVatAmount <> 0 AndAlso mVatSpecification.Count > 1 Then
            ' Only total is shown when we got curency
            TextY = CInt((FooterHeight - (StdFont.GetHeight(e.Graphics) * 3)) - 5)
        End If

        ' Print custom text and factoring text
        Dim BreakdownText As String
        Dim BreakdownTextRect As SizeF
        Dim DescriptionTextRect As SizeF

        ' Factoring orders put the general invoice text first, only when the factoring setup asks
        ' for it, with the factoring text on the next line. An empty result draws nothing and
        ' skips the space check.
        If mOrders(0).Factoring = True Then
            BreakdownText = String.Empty
            If mSetupFactoring.AddInvoiceText = True And mSetupPrinting.InvoiceText <> String.Empty Then
                BreakdownText = mSetupPrinting.InvoiceText & vbNewLine
            End If
            BreakdownText = BreakdownText & mSetupFactoring.InvoiceText

            If BreakdownText <> String.Empty Then
                ' Measuring with RightMargin as the width lets the text wrap onto several lines,
                ' and the wrapped height then decides whether it fits.
                BreakdownTextRect = e.Graphics.MeasureString(BreakdownText, BldFont, RightMargin)

                ' The block is placed so its bottom edge touches TextY, so it fits only if its top
                ' stays below LastTextY. Returning here leaves the page untouched, since nothing
                ' has been drawn yet.
                If LastTextY + BreakdownTextRect.Height > TextY Then Return True
                ' The x offset (RightMargin - width) / 2 centres the block across the printable
                ' width.
                e.Graphics.DrawString(BreakdownText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - BreakdownTextRect.Width) / 2, TextY - BreakdownTextRect.Height), BreakdownTextRect))
            End If
        ElseIf mSetupPrinting.InvoiceText <> String.Empty Then
            DescriptionTextRect = e.Graphics.MeasureString(mSetupPrinting.InvoiceText, BldFont, RightMargin)
            ' Non-factoring orders use the same measure, fit check and centred, bottom-aligned
            ' placement for the general invoice text alone.
            If LastTextY + DescriptionTextRect.Height > TextY Then Return True
            e.Graphics.DrawString(mSetupPrinting.InvoiceText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - DescriptionTextRect.Width) / 2, TextY - DescriptionTextRect.Height), DescriptionTextRect))
        End If

        ' The non-deductible VAT entry, if any, is used below to move its VAT into the net sum.
        ' With a net of 1000 and VAT of 250, of which 50 is not deductible, the sum shows 1050 and
        ' the VAT 200, while the total stays 1250. When GetNotDecuctable returns Nothing, the
        ' figures are shown unchanged.
        Dim VatNotDeductible As VatSpecification = VatSpecification.GetNotDecuctable(mVatSpecification.Values)

        ' Print VAT and Total. When more than one VAT percantage, both foreign and local currency
        ' print else foreign currency isn't printed (allready printed)
        If mOrders(0).ExchangeRate <> 0 AndAlso mVatAmount <> 0 AndAlso mVatSpecification.Count > 1 Then

            ' Draw rectangle
            e.Graphics.FillRectangle(Brushes.Beige, 0, TextY, e.MarginBounds.Width, (StdFont.GetHeight(e.Graphics) * 3) + 1)

            ' Print Vat spesification
            For Each Vat As VatSpecification In mVatSpecification.Values
                ' Each normal entry prints as percentage, VAT label, taxable amount in brackets
                ' and its VAT. These figures are not passed through GetCurrencyValue, and this
                ' block's total is labelled with the local currency code.
                If Vat.VatType = VatType.Normal Then
                    e.Graphics.DrawString(Vat.Percentage.ToString("0.#'%' ", Culture) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & Vat.Amount.ToString("n", Culture) & ") " & Vat.Vat.ToString("n", Culture), StdFont, Brushes.Black, 300, TextY)
                Else
                    ' Non-deductible entries print their base amount but a VAT of zero, matching
                    ' the sum line that carries that VAT instead.
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) & " (" & Vat.Amount.ToString("n", Culture) & ") " & (0).ToString("n", Culture), StdFont, Brushes.Black, 300, TextY)
                End If
                ' Lines stack downward at x 300 from the top of a band filled for three lines.
                TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            Next

            ' Resetting to the band top puts sum, VAT and total beside the breakdown. Labels sit
            ' at RightMargin - 200, and values are right-aligned in a 110-wide box from
            ' RightMargin - 150.
            TextY = CInt((FooterHeight - (StdFont.GetHeight(e.Graphics) * 3)) - 5)

            ' Print NetAmount + Vat
            ' ---------------------
            ' NetAmount
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), StdFont, Brushes.Black, RightMargin - 200, TextY)
            If VatNotDeductible Is Nothing Then
                e.Graphics.DrawString(mNetAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            Else
                e.Graphics.DrawString((mNetAmount + VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            End If
            TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))

            ' Vat
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, RightMargin - 200, TextY)
            ' The VAT shown drops the non-deductible part that was added to the sum above, keeping
            ' sum plus VAT equal to the total.
            If VatNotDeductible Is Nothing Then
                e.Graphics.DrawString(mVatAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            Else
                e.Graphics.DrawString((mVatAmount - VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            End If

            TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            ' A rule under the VAT line separates the total, and the extra unit keeps the bold
            ' total clear of it.
            e.Graphics.DrawLine(Pens.Black, RightMargin - 200, TextY, RightMargin - 40, TextY)
            TextY = TextY + 1

            ' Total
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), BldFont, Brushes.Black, RightMargin - 200, TextY)
            e.Graphics.DrawString(mAmount.ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, BldFont.GetHeight(e.Graphics)), Right)
            ' The local currency code follows the total at RightMargin - 40, where the 110-wide
            ' value box ends.
            e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, BldFont, Brushes.Black, RightMargin - 40, TextY)
        End If
        ' From here sections start again at FooterHeight; the beige band beneath is sized for two
        ' standard lines and one bold line.
        TextY = FooterHeight

        ' Print Bank Acc, SWIFT etc.
        ' --------------------------
        ' Draw rectangle
        e.Graphics.FillRectangle(Brushes.Beige, 0, FooterHeight, e.MarginBounds.Width, (StdFont.GetHeight(e.Graphics) * 2) + BldFont.GetHeight(e.Graphics) + 1)

        ' Without an exchange rate, factoring orders show only the factoring setup's account.
        ' Other orders show the main setup's account, adding IBAN and BIC only when they are set.
        ' Labels sit at x 0 and values at x 90.
        If mOrders(0).ExchangeRate = 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), StdFont, Brushes.Black, 0, TextY)
            If mOrders(0).Factoring = True Then
                e.Graphics.DrawString(mSetupFactoring.BankAccount, StdFont, Brushes.Black, 90, TextY)
                TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            Else
                e.Graphics.DrawString(mSetup.BankAccount, StdFont, Brushes.Black, 90, TextY)
                TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
                ' IBAN
                If mSetup.IBAN <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), StdFont, Brushes.Black, 0, TextY)
                    e.Graphics.DrawString(mSetup.IBAN, StdFont, Brushes.Black, 90, TextY)
                    TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
                End If
                ' BIC
                If mSetup.BIC <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), StdFont, Brushes.Black, 0, TextY)
                    e.Graphics.DrawString(mSetup.BIC, StdFont, Brushes.Black, 90, TextY)
                    TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
                End If
            End If
        Else
            Dim Currency As Currency = mOrders(0).GetCurrency
            TextY = FooterHeight
            ' With an exchange rate, the factoring account wins first. Next comes the order
            ' currency's own IBAN and BIC in the larger font, where BIC is printed even when
            ' empty. Otherwise the main setup details are shown as in the local case.
            If mOrders(0).Factoring = True Then
                ' Print bank account no.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), StdFont, Brushes.Black, 0, TextY)
                e.Graphics.DrawString(mSetupFactoring.BankAccount, LrgFont, Brushes.Black, 90, TextY)
                TextY = CInt(TextY + LrgFont.Height)
            ElseIf Currency.IBAN <> String.Empty Then
                ' IBAN
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, TextY)
                e.Graphics.DrawString(Currency.IBAN, LrgFont, Brushes.Black, 90, TextY)
                TextY = CInt(TextY + LrgFont.Height)
                ' BIC
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, TextY)
                e.Graphics.DrawString(Currency.BIC, LrgFont, Brushes.Black, 90, TextY)
                TextY = CInt(TextY + LrgFont.Height)
            Else
                ' Print bank account no.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), StdFont, Brushes.Black, 0, TextY)
                e.Graphics.DrawString(mSetup.BankAccount, StdFont, Brushes.Black, 90, TextY)
                TextY = CInt(TextY + StdFont.Height)
                ' IBAN
                If mSetup.IBAN <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), StdFont, Brushes.Black, 0, TextY)
                    e.Graphics.DrawString(mSetup.IBAN, StdFont, Brushes.Black, 90, TextY)
                    TextY = CInt(TextY + StdFont.Height)
                End If
                ' BIC
                If mSetup.BIC <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), StdFont, Brushes.Black, 0, TextY)
                    e.Graphics.DrawString(mSetup.BIC, StdFont, Brushes.Black, 90, TextY)
                    TextY = CInt(TextY + StdFont.Height)
                End If
            End If
        End If

        ' Print Vat specification in Order Currency
        TextY = FooterHeight
        ' With more than one VAT entry, the breakdown is repeated at x 300 beside the bank
        ' details, each amount passed through GetCurrencyValue of the first order. A single entry
        ' is shown in the totals label instead.
        If mVatSpecification.Count > 1 Then
            For Each Vat As VatSpecification In mVatSpecification.Values
                If Vat.VatType = VatType.Normal Then
                    e.Graphics.DrawString(Vat.Percentage.ToString("0.#'%' ", Culture) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & mOrders(0).GetCurrencyValue(Vat.Amount).ToString("n", Culture) & ") " & mOrders(0).GetCurrencyValue(Vat.Vat).ToString("n", Culture), StdFont, Brushes.Black, 300, TextY)
                Else
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) & " (" & mOrders(0).GetCurrencyValue(Vat.Amount).ToString("n", Culture) & ") " & (0).ToString("n", Culture), StdFont, Brushes.Black, 300, TextY)
                End If
                TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            Next
        End If

        TextY = FooterHeight
        ' The compact layout is used only without an exchange rate and with LocalCurrencyPlacement
        ' 0. It puts labels at RightMargin - 160, right-aligns values to RightMargin itself and
        ' prints no currency code. Every other case takes the Else layout, which adds a code
        ' column.
        If mOrders(0).ExchangeRate = 0 AndAlso RegionalInfo.LocalCurrencyPlacement = 0 Then
            ' Print Net amount + Vat + total
            ' ------------------------------
            ' Net amount
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), StdFont, Brushes.Black, RightMargin - 160, TextY)
            If VatNotDeductible Is Nothing Then
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            Else
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            End If
            TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            ' Vat
            If mVatSpecification.Count = 1 Then
                ' With one VAT entry, its rate goes into the label and the whole VAT amount is
                ' shown; a sole non-deductible entry shows zero.
                If mVatSpecification.Values(0).VatType = VatType.Normal Then
                    e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, RightMargin - 160, TextY)
                    e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                Else
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), StdFont, Brushes.Black, RightMargin - 160, TextY)
                    e.Graphics.DrawString((0).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                End If
            Else
                ' With several entries the label is plain, and the non-deductible VAT is taken out
                ' as in the sum line.
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, RightMargin - 160, TextY)
                If VatNotDeductible Is Nothing Then
                    e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                Else
                    e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                End If

            End If

            TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            ' The rule spans the whole 160-wide block up to RightMargin.
            e.Graphics.DrawLine(Pens.Black, RightMargin - 160, TextY, RightMargin, TextY)
            TextY = TextY + 1

            ' Total
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), BldFont, Brushes.Black, RightMargin - 160, TextY)
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - 110, TextY, 110, BldFont.GetHeight(e.Graphics)), Right)

        Else
            ' Print Net amount + Vat + total
            ' ------------------------------
            Dim Pos As Integer = CInt(RightMargin - 200)
            ' For a single VAT entry in a foreign-currency order with VAT, a second column is
            ' added. Labels shift left to RightMargin - 350, and the unconverted net, VAT and
            ' total go right-aligned between RightMargin - 300 and RightMargin - 190, followed by
            ' the local currency code. With RightMargin 700, labels start at 350, this column
            ' spans 400-510 with its code at 510, and the converted column spans 550-660 with its
            ' code at 660.
            If mOrders(0).ExchangeRate <> 0 AndAlso mVatAmount <> 0 AndAlso mVatSpecification.Count = 1 Then
                Pos = CInt(RightMargin - 350)

                ' Print net and VAT amount in foreign currency
                TextY = FooterHeight
                If VatNotDeductible Is Nothing Then
                    e.Graphics.DrawString(mNetAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 300, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                    TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
                    e.Graphics.DrawString(mVatAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 300, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                Else
                    e.Graphics.DrawString((mNetAmount + VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 300, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                    TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
                    e.Graphics.DrawString((mVatAmount - VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 300, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                End If
                ' These steps repeat the line advances and one-unit gap of the converted column,
                ' so both totals share a baseline; no rule is drawn under this column.
                TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
                TextY = TextY + 1

                'Print total in foreign currency
                e.Graphics.DrawString(mAmount.ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - 300, TextY, 110, BldFont.GetHeight(e.Graphics)), Right)
                e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, BldFont, Brushes.Black, RightMargin - 190, TextY)
            End If
            ' The converted column starts again at the top, so its rows line up with the
            ' unconverted column beside it.
            TextY = FooterHeight
            ' Net amount
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), StdFont, Brushes.Black, Pos, TextY)
            If VatNotDeductible Is Nothing Then
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            Else
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
            End If
            TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            ' Vat
            If mVatSpecification.Count = 1 Then
                If mVatSpecification.Values(0).VatType = VatType.Normal Then
                    e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, Pos, TextY)
                    e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                Else
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), StdFont, Brushes.Black, Pos, TextY)
                    e.Graphics.DrawString((0).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                End If
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, Pos, TextY)
                If VatNotDeductible Is Nothing Then
                    e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                Else
                    e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - VatNotDeductible.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, StdFont.GetHeight(e.Graphics)), Right)
                End If

            End If
            TextY = CInt(TextY + StdFont.GetHeight(e.Graphics))
            ' The rule runs from the label start to the end of the value box, so it lengthens when
            ' Pos moves left.
            e.Graphics.DrawLine(Pens.Black, Pos, TextY, RightMargin - 40, TextY)
            TextY = TextY + 1

            ' Total
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), BldFont, Brushes.Black, Pos, TextY)
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - 150, TextY, 110, BldFont.GetHeight(e.Graphics)), Right)
            ' The code after the total is the local one when there is no exchange rate, and
            ' otherwise the order's CurrencyISO. In the two-column case, the left total therefore
            ' carries the local code and the right total the order's code.
            If mOrders(0).ExchangeRate = 0 Then
                e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, BldFont, Brushes.Black, RightMargin - 40, TextY)
            Else
                Dim Currency As Currency = mOrders(0).GetCurrency
                e.Graphics.DrawString(mOrders(0).CurrencyISO, BldFont, Brushes.Black, RightMargin - 40, TextY)
            End If
        End If

        ' Print DueDate and KidCode
        ' -------------------------
        TextY = CInt(TextY + (StdFont.GetHeight(e.Graphics) + 10)) ' Add +10 to make room for the note under total...

        ' DueDate
        ' Draw rectangle
        e.Graphics.FillRectangle(Brushes.Beige, 0, TextY, e.MarginBounds.Width, StdFont.GetHeight(e.Graphics))

        ' The due date row starts one standard line plus 10 below the total line. Continuing the
        ' example, the total sits at 928 + 30 + 1 = 959, and the row at 959 + 15 + 10 = 984, its
        ' band ending at 999, inside BtmMargin 1000.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", Culture), StdFont, Brushes.Black, 0, TextY)
        ' DueDate is read through Value, so the first order must have a due date, or
        ' InvalidOperationException is thrown. A KID code, when set, goes on the same row,
        ' right-aligned across the full margin width.
        e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), StdFont, Brushes.Black, 90, TextY)
        ' KidCode
        If mOrders(0).KidCode <> String.Empty Then e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("KIDCode", Culture) & ": " & mOrders(0).KidCode, StdFont, Brushes.Black, New RectangleF(0, TextY, e.MarginBounds.Width, StdFont.GetHeight(e.Graphics)), Right)

    End Function

End Class
