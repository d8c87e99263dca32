' Draws an invoice page footer inside the margin bounds. If the footer would overlap the body text
' ending at LastTextY, it returns True without drawing anything, so the caller can carry the body
' over to a new page. The footer top is computed first, and an invoice or factoring notice is
' centred just above a full-width rule drawn there. Below the rule, three columns start at the
' same height: an optional VAT breakdown at x 280, sum, VAT and total at the right, and bank
' details with an optional KID code at the left. All amounts and flags come from the first order
' and from the VAT specifications and totals held in the class fields.
Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class PrintInvoice


   ''' <summary>
   ''' RightMargin serves as the usable width, and LastTextY is the lowest y already taken by body
   ''' text.
   ''' </summary>
   Private Function mPrintFooterNoGiro(ByVal e As PrintPageEventArgs, ByVal LastTextY As Integer, ByVal RightMargin As Single, Culture As CultureInfo) As Boolean
      Dim RestartBodyText As Boolean

      Dim TextY As Integer
      ' Reserves two large-font rows (three when the order has a KID code), one large bold row and
      ' a 10-unit gap above the bottom of the margin bounds. For example, height 1000, large font
      ' 20, large bold 22 and no KID code give 1000 - 40 - 22 - 10 = 928.
      TextY = e.MarginBounds.Height - LrgFont.GetHeight(e.Graphics) * If(String.IsNullOrWhiteSpace(mOrders(0).KidCode), 2, 3) - LrgBldFont.GetHeight(e.Graphics) - 10

      ' Checked before anything is drawn, so returning True leaves the page untouched.
      If LastTextY > TextY Then
         RestartBodyText = True
      Else
         If mOrders(0).Factoring Then
            Dim TextString As String = String.Empty

            ' With factoring, the general invoice text goes on its own line above the factoring
            ' text, but only when the factoring setup asks for it.
            If mSetupFactoring.AddInvoiceText And mSetupPrinting.InvoiceText <> String.Empty Then
               TextString = mSetupPrinting.InvoiceText + vbCrLf
            End If

            TextString += mSetupFactoring.InvoiceText

            ' Both texts can be empty, in which case no notice is drawn and the rule follows
            ' directly.
            If TextString <> String.Empty Then
               ' Measured with a wrap width of RightMargin so the height covers wrapped lines. The
               ' box then ends exactly at TextY and is centred: width 300 with RightMargin 700
               ' starts at x 200.
               Dim TextSize As SizeF = e.Graphics.MeasureString(TextString, BldFont, CInt(RightMargin))
               ' The notice sits above TextY, so it too must clear the body text; if it does not,
               ' the method returns before drawing anything.
               If LastTextY + TextSize.Height > TextY Then
                  RestartBodyText = True
                  Return RestartBodyText
               End If

               e.Graphics.DrawString(TextString, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - TextSize.Width) / 2, TextY - TextSize.Height), TextSize))
            End If
         Else
            If mSetupPrinting.InvoiceText <> String.Empty Then
               Dim TextSize As SizeF = e.Graphics.MeasureString(mSetupPrinting.InvoiceText, BldFont, CInt(RightMargin))
               If LastTextY + TextSize.Height > TextY Then
                  RestartBodyText = True
                  Return RestartBodyText
               End If

               e.Graphics.DrawString(mSetupPrinting.InvoiceText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - TextSize.Width) / 2, TextY - TextSize.Height), TextSize))
            End If
         End If

         ' The heavy rule marks the footer top; every column below it starts at TextY + 10.
         e.Graphics.DrawLine(New Pen(Color.Black, 2), 0, TextY, RightMargin, TextY)

         Dim SumY As Integer
         SumY = TextY + 10

         ' The breakdown is drawn only for two or more entries, and non-normal VAT types show
         ' their base amount with a VAT of zero. The format "0.#'%' " prints 25 as "25% " and 12.5
         ' as "12.5% ", using Culture's decimal separator.
         If mVatSpecification.Count > 1 Then
            For Each Specification In mVatSpecification.Values
               If Specification.VatType = VatTypeEnum.Normal Then
                  e.Graphics.DrawString(Specification.Percentage.ToString("0.#'%' ", Culture) + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) + " (" + mOrders(0).GetCurrencyValue(Specification.Amount).ToString("n", Culture) + ") " + mOrders(0).GetCurrencyValue(Specification.Vat).ToString("n", Culture), StdFont, Brushes.Black, 280, SumY)
               Else
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) + " (" + mOrders(0).GetCurrencyValue(Specification.Amount).ToString("n", Culture) + ") " + 0 .ToString("n", Culture), StdFont, Brushes.Black, 280, SumY)
               End If
               SumY += StdFont.Height
            Next
         End If

         ' Reset so the sum column starts level with the breakdown rather than below it.
         SumY = TextY + 10

         e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), LrgFont, Brushes.Black, RightMargin - 220, SumY)

         Dim RoundOffVat As VatSpecification
         ' When a non-deductible entry exists, its VAT moves from the VAT row into the Sum row:
         ' net 100, VAT 25 and non-deductible VAT 2 print Sum 102 and VAT 23.
         RoundOffVat = VatSpecification.GetNotDecuctable(mVatSpecification.Values)
         If RoundOffVat Is Nothing Then
            ' Amounts are right-aligned in a 110-wide box ending at RightMargin - 40, which leaves
            ' the last 40 units for the currency code beside the total.
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)
         Else
            e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + RoundOffVat.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)
         End If
         SumY += LrgFont.Height

         ' With a single entry, the VAT label carries its percentage, and a non-normal type prints
         ' a zero VAT amount.
         If mVatSpecification.Count = 1 Then
            If mVatSpecification.Values(0).VatType = VatTypeEnum.Normal Then
               e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") + "% " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, SumY)
               e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)
            Else
               e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), LrgFont, Brushes.Black, RightMargin - 220, SumY)
               e.Graphics.DrawString(0 .ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)
            End If
         Else
            If RoundOffVat Is Nothing Then
               e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, SumY)
               e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)
            Else
               e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), LrgFont, Brushes.Black, RightMargin - 220, SumY)
               e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - RoundOffVat.Vat).ToString("n", Culture), LrgFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)
            End If
         End If
         SumY += LrgFont.Height

         ' Underlines the sum and VAT rows across the label and amount area, above the bold total.
         e.Graphics.DrawLine(Pens.Black, RightMargin - 220, SumY, RightMargin - 40, SumY)
         SumY += 1
         e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), LrgBldFont, Brushes.Black, RightMargin - 220, SumY)
         e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), LrgBldFont, Brushes.Black, New RectangleF(RightMargin - 150, SumY, 110, LrgFont.Height), Right)

         ' An exchange rate of zero is treated as local currency. The ISO code is printed only
         ' when the regional placement setting is positive, and bank details come from the general
         ' or factoring setup.
         If mOrders(0).ExchangeRate = 0 Then
            If RegionalInfo.LocalCurrencyPlacement > 0 Then e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, SumY)
            ' Reset so the bank column on the left starts level with the other columns, with
            ' labels at x 0 and values at x 90.
            SumY = TextY + 10

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), LrgFont, Brushes.Black, 0, SumY)
            ' Factoring invoices show only the factoring account. Ordinary invoices add IBAN and
            ' BIC from the general setup, each skipped when empty.
            If mOrders(0).Factoring Then
               e.Graphics.DrawString(mSetupFactoring.BankAccount, LrgFont, Brushes.Black, 90, SumY)
               SumY += LrgFont.Height
            Else
               e.Graphics.DrawString(mSetup.BankAccount, LrgFont, Brushes.Black, 90, SumY)
               SumY += LrgFont.Height

               If mSetup.IBAN <> String.Empty Then
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, SumY)
                  e.Graphics.DrawString(mSetup.IBAN, LrgFont, Brushes.Black, 90, SumY)
                  SumY += LrgFont.Height
               End If

               If mSetup.BIC <> String.Empty Then
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, SumY)
                  e.Graphics.DrawString(mSetup.BIC, LrgFont, Brushes.Black, 90, SumY)
                  SumY += LrgFont.Height
               End If
            End If
         Else
            ' For a foreign currency, the order's ISO code always follows the total, and the
            ' currency's own IBAN and BIC take priority over the general bank details.
            Dim Currency As Currency = mOrders(0).GetCurrency

            e.Graphics.DrawString(mOrders(0).CurrencyISO, LrgBldFont, Brushes.Black, RightMargin - 40, SumY)
            SumY = TextY + 10

            ' Factoring uses the factoring account whatever the currency.
            If mOrders(0).Factoring Then
               e.Graphics.DrawString(mSetupFactoring.BankAccount, LrgFont, Brushes.Black, 90, SumY)
               SumY += LrgFont.Height
            Else
               ' When the currency has an IBAN, its BIC row is printed too, even if empty.
               ' Otherwise the general account, IBAN and BIC are used as for local currency.
               If Currency.IBAN <> String.Empty Then
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, SumY)
                  e.Graphics.DrawString(Currency.IBAN, LrgFont, Brushes.Black, 90, SumY)
                  SumY += LrgFont.Height

                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, SumY)
                  e.Graphics.DrawString(Currency.BIC, LrgFont, Brushes.Black, 90, SumY)
                  SumY += LrgFont.Height
               Else
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), LrgFont, Brushes.Black, 0, SumY)
                  e.Graphics.DrawString(mSetup.BankAccount, LrgFont, Brushes.Black, 90, SumY)
                  SumY += LrgFont.Height

                  If mSetup.IBAN <> String.Empty Then
                     e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, SumY)
                     e.Graphics.DrawString(mSetup.IBAN, LrgFont, Brushes.Black, 90, SumY)
                     SumY += LrgFont.Height
                  End If

                  If mSetup.BIC <> String.Empty Then
                     e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, SumY)
                     e.Graphics.DrawString(mSetup.BIC, LrgFont, Brushes.Black, 90, SumY)
                     SumY += LrgFont.Height
                  End If
               End If
            End If
         End If

         ' Drawn on the row after the last bank row; TextY reserved one extra large-font row when
         ' a KID code exists.
         If mOrders(0).KidCode <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("KIDCode", Culture), LrgFont, Brushes.Black, 0, SumY)
            e.Graphics.DrawString(mOrders(0).KidCode, LrgFont, Brushes.Black, 90, SumY)
         End If
      End If

      ' False means the footer was drawn below the body text.
      Return RestartBodyText
   End Function

End Class
