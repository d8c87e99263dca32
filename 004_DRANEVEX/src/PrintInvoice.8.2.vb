' Draws the bottom block of an invoice page for the case where no giro form is printed. The block
' has an optional centred notice, a dividing line and a VAT breakdown. A Sum/VAT/Total column sits
' on the right and payment details (bank account, IBAN, BIC, KID code) sit on the left. The
' function first works out a reserved band, giroMin, at the bottom of the margin area. If the body
' text or the notice would reach into that band, it returns True before drawing anything;
' otherwise it draws everything and falls off the end, so VB returns the default False. All
' figures come from class state: the first entry of mOrders, the setup objects, mVatSpecification
' and the precomputed net, VAT and total amounts.
Imports System.Math
Imports System.Drawing.Printing

Partial Public Class PrintInvoice

    ' Return True if not enough space for giro. False means print giro
    Private Function mPrintFooterNoGiro(ByVal e As PrintPageEventArgs, ByVal LastTextY As Integer, ByVal RightMargin As Single, ByVal Culture As Globalization.CultureInfo) As Boolean
        Dim giroMin As Integer = e.MarginBounds.Height - (LrgFont.GetHeight(e.Graphics) * If(String.IsNullOrWhiteSpace(mOrders(0).KidCode), 2, 3)) - LrgBldFont.GetHeight(e.Graphics) - 10
        ' Nothing has been drawn yet, so a True result leaves the page untouched.
        If LastTextY > giroMin Then Return True
        Dim Y As Integer
        Dim StringSize As SizeF

        ' Text above giro
        If mOrders(0).Factoring Then
            Dim Text As String = String.Empty
            ' The general invoice text goes above the factoring text, separated by a line break,
            ' only when the factoring setup asks for it and the text is non-empty.
            If mSetupFactoring.AddInvoiceText And mSetupPrinting.InvoiceText <> String.Empty Then Text = mSetupPrinting.InvoiceText & vbCrLf
            Text &= mSetupFactoring.InvoiceText
            If Text <> String.Empty Then
                StringSize = e.Graphics.MeasureString(Text, BldFont, RightMargin)
                ' The notice is drawn with its bottom edge on giroMin, so it fits only if its
                ' measured height still clears the last body line; otherwise the function returns
                ' True and still draws nothing.
                If LastTextY + StringSize.Height > giroMin Then Return True
                ' X is (RightMargin - width) / 2, which centres the measured block between 0 and
                ' RightMargin.
                e.Graphics.DrawString(Text, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - StringSize.Width) / 2, giroMin - StringSize.Height), StringSize))
            End If
        ElseIf mSetupPrinting.InvoiceText <> String.Empty Then
            StringSize = e.Graphics.MeasureString(mSetupPrinting.InvoiceText, BldFont, RightMargin)
            If LastTextY + StringSize.Height > giroMin Then Return True
            e.Graphics.DrawString(mSetupPrinting.InvoiceText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - StringSize.Width) / 2, giroMin - StringSize.Height), StringSize))
        End If

        ' Splitline
        e.Graphics.DrawLine(New Pen(Color.Black, 2), 0, giroMin, RightMargin, giroMin)

        ' Vat specification
        Y = giroMin + 10
        ' The breakdown appears only with two or more VAT specifications. A single rate is shown
        ' instead on the VAT line of the right-hand column further down.
        If mVatSpecification.Count > 1 Then
            For Each VatSpec As VatSpecification In mVatSpecification.Values
                If VatSpec.VatType = VatTypes.Normal Then
                    ' The format "0.#'%' " turns 25 into "25% " and 12.5 into "12.5% ". The net
                    ' base follows in parentheses, then the VAT amount.
                    e.Graphics.DrawString(VatSpec.Percentage.ToString("0.#'%' ", Culture) & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & mOrders(0).GetCurrencyValue(VatSpec.Amount).ToString("n", Culture) & ") " & mOrders(0).GetCurrencyValue(VatSpec.Vat).ToString("n", Culture), StdFont, Brushes.Black, 280, Y)
                Else
                    ' Types other than Normal always show a VAT amount of zero.
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) & " (" & mOrders(0).GetCurrencyValue(VatSpec.Amount).ToString("n", Culture) & ") " & 0.ToString("n", Culture), StdFont, Brushes.Black, 280, Y)
                End If
                Y += StdFont.Height
            Next
        End If
        ' Net amount
        Y = giroMin + 10
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), LrgFont, Brushes.Black, RightMargin - 220, Y)
        ' The result may be Nothing, and every use below checks for that.
        Dim NotDeductible As VatSpecification = VatSpecification.GetNotDecuctable(mVatSpecification.Values)
        If NotDeductible Is Nothing Then
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
        Else
            ' Non-deductible VAT is moved into the sum, and the multi-rate VAT line subtracts it
            ' again. Example: net 1000 and VAT 250, of which 50 is non-deductible, print as Sum
            ' 1050 and VAT 200.
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + NotDeductible.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
        End If
        ' Vat
        Y += LrgFont.Height
        ' With one specification, its type decides the label: a Normal rate shows its percentage
        ' and mVatAmount, anything else shows the non-deductible label and zero.
        If mVatSpecification.Count = 1 Then
            If mVatSpecification.Values(0).VatType = VatTypes.Normal Then
                e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, Y)
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), LrgFont, Brushes.Black, RightMargin - 220, Y)
                e.Graphics.DrawString(0.ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
            End If
        Else
            If NotDeductible Is Nothing Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, Y)
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, Y)
                e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - NotDeductible.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
            End If
        End If
        ' Total
        Y += LrgFont.Height
        ' The rule spans from the label column at RightMargin - 220 to the end of the amount box
        ' at RightMargin - 40.
        e.Graphics.DrawLine(Pens.Black, RightMargin - 220, Y, RightMargin - 40, Y)
        Y += 1
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), LrgBldFont, Brushes.Black, RightMargin - 220, Y)
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), LrgBldFont, Brushes.Black, New RectangleF(RightMargin - 150, Y, 110, LrgFont.Height), Right)
        ' An exchange rate of zero is handled as a local-currency invoice. Any other rate takes
        ' the foreign-currency branch, which prints the order's currency code and may use that
        ' currency's own IBAN and BIC.
        If mOrders(0).ExchangeRate = 0 Then
            ' The local ISO code goes after the total only when the configured placement compares
            ' greater than Prefix.
            If RegionalInfo.LocalCurrencyPlacement > RegionalInfo.CurrencyPlacement.Prefix Then
                e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, Y)
            End If

            ' Payment details restart at the top of the block, in the left column at x 0 for
            ' labels and x 90 for values.
            Y = giroMin + 10
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), LrgFont, Brushes.Black, 0, Y)
            ' Factored invoices show only the factoring bank account; IBAN and BIC from the
            ' company setup are skipped.
            If mOrders(0).Factoring Then
                e.Graphics.DrawString(mSetupFactoring.BankAccount, LrgFont, Brushes.Black, 90, Y)
                Y += LrgFont.Height
            Else
                e.Graphics.DrawString(mSetup.BankAccount, LrgFont, Brushes.Black, 90, Y)
                Y += LrgFont.Height
                ' IBAN and BIC each get a line only when non-empty, and Y advances only for lines
                ' actually drawn.
                If mSetup.IBAN <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, Y)
                    e.Graphics.DrawString(mSetup.IBAN, LrgFont, Brushes.Black, 90, Y)
                    Y += LrgFont.Height
                End If
                If mSetup.BIC <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, Y)
                    e.Graphics.DrawString(mSetup.BIC, LrgFont, Brushes.Black, 90, Y)
                    Y += LrgFont.Height
                End If
            End If
        Else
            ' The currency record's IBAN decides whether the currency-specific account details
            ' replace the company ones.
            Dim Currency As Currency = mOrders(0).GetCurrency
            e.Graphics.DrawString(mOrders(0).CurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, Y)

            Y = giroMin + 10
            If mOrders(0).Factoring Then
                e.Graphics.DrawString(mSetupFactoring.BankAccount, LrgFont, Brushes.Black, 90, Y)
                Y += LrgFont.Height
            ElseIf Currency.IBAN <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, Y)
                e.Graphics.DrawString(Currency.IBAN, LrgFont, Brushes.Black, 90, Y)
                Y += LrgFont.Height

                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, Y)
                e.Graphics.DrawString(Currency.BIC, LrgFont, Brushes.Black, 90, Y)
                Y += LrgFont.Height
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), LrgFont, Brushes.Black, 0, Y)
                e.Graphics.DrawString(mSetup.BankAccount, LrgFont, Brushes.Black, 90, Y)
                Y += LrgFont.Height
                If mSetup.IBAN <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, Y)
                    e.Graphics.DrawString(mSetup.IBAN, LrgFont, Brushes.Black, 90, Y)
                    Y += LrgFont.Height
                End If
                If mSetup.BIC <> String.Empty Then
                    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, Y)
                    e.Graphics.DrawString(mSetup.BIC, LrgFont, Brushes.Black, 90, Y)
                    Y += LrgFont.Height
                End If
            End If
        End If

        ' The KID line lands below whichever payment lines were drawn, because each branch above
        ' advanced Y once per printed line.
        If mOrders(0).KidCode <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("KIDCode", Culture), LrgFont, Brushes.Black, 0, Y)
            e.Graphics.DrawString(mOrders(0).KidCode, LrgFont, Brushes.Black, 90, Y)
        End If
    End Function


End Class
