' Draws the bottom block of an invoice page that has no payment slip, using fields the rest of the
' partial class fills before printing: orders, setup objects, VAT specification, totals, fonts and
' an amount format. The footer rows are anchored to a start Y measured upward from the bottom
' margin. The function returns True to ask the caller for a new page when earlier content or the
' invoice notes would collide with that block. Only the first order decides currency, factoring,
' due date and payment reference. Amounts are printed as stored next to the local currency code,
' or passed through the order's GetCurrencyValue when shown in the order's currency, so a
' foreign-currency invoice with VAT can show both.
Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class PrintInvoice

#Region " Attributes for printing "

#End Region

#Region " Printing "

  ''' <summary>
  ''' Returns True when the footer cannot fit below LastTextY, the lowest Y already used on the
  ''' page, so the caller can continue on a new page. Otherwise it draws everything and falls
  ''' through, which in Visual Basic returns the default False. BtmMargin is the bottom limit,
  ''' RightMargin the right edge used for the right-hand columns and for centring, and Culture
  ''' formats numbers, dates and resource strings.
  ''' </summary>
  Private Function mPrintFooterNoGiro2(ByVal e As PrintPageEventArgs, ByVal LastTextY As Integer, ByVal BtmMargin As Integer, ByVal RightMargin As Single, ByVal Culture As CultureInfo) As Boolean

    ' Top of the footer: BtmMargin minus three StdFont lines, one BldFont line and 10 more; with
    ' BtmMargin 1000, StdFont height 15 and BldFont height 17 it is 1000 - 45 - 17 - 10 = 928. The
    ' bank rows, VAT breakdown and sum block all start here.
    Dim TextY As Integer
    ' Holds the non-deductible entry of the VAT specification, or Nothing when there is none; when
    ' present, its Vat moves from the VAT line to the Sum line in every sum block.
    Dim NotDeductibleVat As VatSpecification

    ' Beräkna startpunkt för texten nertill på A4-sidan
    TextY = CInt(BtmMargin - (3 * StdFont.GetHeight(e.Graphics)) - BldFont.GetHeight(e.Graphics) - (10))

    ' Om texten i högerkolumn och vänsterkolumn tillsammans blir högre
    ' än utrymmet där kan skrivas, gå till nästa sida
    If LastTextY > TextY Then Return True


    Dim InvoiceInfoAndFacturingTextY As Integer ' Bestämmer den vertikala pos för fakt. text och senare momsredogörelse (avdragsgill eller ej)

    ' Notes are drawn so that they end at this Y, so it is their bottom edge.
    InvoiceInfoAndFacturingTextY = TextY

    ' A foreign-currency invoice with VAT and more than one rate gets an extra three-line
    ' local-currency block above the bank rows. The notes bottom is therefore raised by three
    ' StdFont lines plus 5; with the numbers above, 928 - 45 - 5 = 878. The same condition guards
    ' that block further down.
    If mOrders(0).ExchangeRate <> 0 AndAlso mVatAmount <> 0 AndAlso mVatSpecification.Count > 1 Then InvoiceInfoAndFacturingTextY = CInt(TextY - (3 * StdFont.GetHeight(e.Graphics)) - (5))

    ' Skriv ut ev. texter om fakturering
    If mOrders(0).Factoring Then
      ' Builds the factoring note: the general invoice text and a line break first when the
      ' factoring setup asks for it and the text is non-empty, then the factoring text itself.
      Dim T As String = String.Empty
      If mSetupFactoring.AddInvoiceText And mSetupPrinting.InvoiceText <> String.Empty Then
        T = mSetupPrinting.InvoiceText & vbNewLine
      End If
      T = T & mSetupFactoring.InvoiceText
      ' Nothing is drawn when both parts are empty.
      If T <> String.Empty Then
        Dim Size As SizeF
        ' The width is capped at RightMargin so long text wraps; the measured height is then
        ' tested against the room between LastTextY and the notes bottom.
        Size = e.Graphics.MeasureString(T, BldFont, CInt(RightMargin))
        ' Too tall to fit above the footer: ask for a new page before anything of the footer is
        ' drawn on this one.
        If LastTextY + Size.Height > InvoiceInfoAndFacturingTextY Then Return True
        ' Centred horizontally at (RightMargin - width) / 2 and placed so its bottom edge sits on
        ' InvoiceInfoAndFacturingTextY, growing upward.
        e.Graphics.DrawString(T, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - Size.Width) / 2, InvoiceInfoAndFacturingTextY - Size.Height), Size))
      End If
    ElseIf mSetupPrinting.InvoiceText <> String.Empty Then
      ' Without factoring, only the general invoice text is shown, with the same fit test and
      ' centring as the factoring note.
      Dim Size As SizeF
      Size = e.Graphics.MeasureString(mSetupPrinting.InvoiceText, BldFont, CInt(RightMargin))
      If LastTextY + Size.Height > InvoiceInfoAndFacturingTextY Then Return True
      e.Graphics.DrawString(mSetupPrinting.InvoiceText, BldFont, Brushes.Black, New RectangleF(New PointF((RightMargin - Size.Width) / 2, InvoiceInfoAndFacturingTextY - Size.Height), Size))
    End If

    ' Looked up before any sum block, because each of them adjusts Sum and VAT by this entry.
    NotDeductibleVat = VatSpecification.GetNotDecuctable(mVatSpecification.Values)

    ' Skriv ut moms och total - om normal moms eller om mer än en moms      
    If mOrders(0).ExchangeRate <> 0 AndAlso mVatAmount <> 0 AndAlso mVatSpecification.Count > 1 Then

      ' Beige band, three StdFont lines high plus 1, behind the local-currency VAT rows and the
      ' sum block beside them.
      e.Graphics.FillRectangle(Brushes.Beige, 0, InvoiceInfoAndFacturingTextY, e.MarginBounds.Width, (StdFont.GetHeight(e.Graphics) * 3) + 1)
      ' Skriv ut moms per procentsats
      For Each VatSpec As VatSpecification In mVatSpecification.Values
        ' The quoted '%' in the format is a literal, so the percentage is not multiplied by 100 as
        ' an unquoted % would be. Amounts here are not converted, matching the local-currency
        ' total on the right.
        If VatSpec.VatType = VatTypeEnum.Normal Then
          e.Graphics.DrawString(VatSpec.Percentage.ToString("0.#'%' ", Culture) _
                                & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & VatSpec.Amount.ToString("n", Culture) & ") " & VatSpec.Vat.ToString("n", Culture), StdFont, Brushes.Black, 300, InvoiceInfoAndFacturingTextY)
        Else
          ' Non-deductible rows show the base in parentheses and a VAT of 0.
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) _
                                    & " (" & VatSpec.Amount.ToString("n", Culture) & ") " & 0.ToString("n", Culture), StdFont, Brushes.Black, 300, InvoiceInfoAndFacturingTextY)
        End If
        ' Each rate gets its own StdFont row, starting at the top of the band.
        InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      Next

      ' Back to the band top so Sum, VAT and Total line up with the first VAT rows.
      InvoiceInfoAndFacturingTextY = CInt(TextY - (3 * StdFont.GetHeight(e.Graphics)) - (5))

      ' Skriv ut Summa
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), StdFont, Brushes.Black, RightMargin - (200), InvoiceInfoAndFacturingTextY)
      ' Example: net 1000 and VAT 250, of which 20 is non-deductible, give Sum 1020 and VAT 230.
      ' The 20 is shown as cost rather than VAT, and Sum plus VAT stays 1250.
      If NotDeductibleVat Is Nothing Then
        e.Graphics.DrawString(mNetAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      Else
        e.Graphics.DrawString((mNetAmount + NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      End If

      ' Skriv ut moms
      InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, RightMargin - (200), InvoiceInfoAndFacturingTextY)
      If NotDeductibleVat Is Nothing Then
        e.Graphics.DrawString(mVatAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      Else
        ' Removes the same non-deductible Vat that was added to Sum above.
        e.Graphics.DrawString((mVatAmount - NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      End If

      ' Skriv ut total
      InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      ' Rule under the VAT row; the total row starts 1 unit below it.
      e.Graphics.DrawLine(Pens.Black, RightMargin - (200), InvoiceInfoAndFacturingTextY, RightMargin - (40), InvoiceInfoAndFacturingTextY)
      InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + 1
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), BldFont, Brushes.Black, RightMargin - (200), InvoiceInfoAndFacturingTextY)
      e.Graphics.DrawString(mAmount.ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), BldFont.GetHeight(e.Graphics)), Right)
      ' This block always shows local amounts, so the local ISO code follows the total.
      e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, BldFont, Brushes.Black, RightMargin - (40), InvoiceInfoAndFacturingTextY)

    End If

    ' Skriv ut bank text, egen text eller standard text beroende om inbetalningskort ska skrivas ut eller ej.
    InvoiceInfoAndFacturingTextY = CInt(TextY)
    ' Beige band behind the bank rows: two StdFont lines plus one BldFont line, plus 1, inside the
    ' space that TextY reserved.
    e.Graphics.FillRectangle(Brushes.Beige, 0, TextY, e.MarginBounds.Width, (StdFont.GetHeight(e.Graphics) * 2) + BldFont.GetHeight(e.Graphics) + 1)

    ' An ExchangeRate of 0 marks a local-currency invoice. Bank details then come from the
    ' factoring setup or the own setup, one StdFont line per row.
    If mOrders(0).ExchangeRate = 0 Then
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)

      ' With factoring, only the factoring account is printed; the own IBAN and BIC are left out.
      If mOrders(0).Factoring Then
        e.Graphics.DrawString(mSetupFactoring.BankAccount, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
        InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      Else
        e.Graphics.DrawString(mSetup.BankAccount, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
        InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
        ' IBAN and BIC rows are printed only when set, and each one pushes the next row down one
        ' line.
        If mSetup.IBAN <> String.Empty Then
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(mSetup.IBAN, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
          InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
        End If
        If mSetup.BIC <> String.Empty Then
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(mSetup.BIC, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
          InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
        End If
      End If
    Else
      ' The order's currency record supplies IBAN and BIC for a foreign-currency invoice.
      Dim TheCurrency As Currency
      TheCurrency = mOrders(0).GetCurrency

      InvoiceInfoAndFacturingTextY = CInt(TextY)

      If mOrders(0).Factoring Then
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
        ' Printed in the large font. Y advances by the integer Font.Height rather than by
        ' GetHeight of the print Graphics used in the local branch.
        e.Graphics.DrawString(mSetupFactoring.BankAccount, LrgFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
        InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + LrgFont.Height
      Else
        ' A currency IBAN selects the currency's account: IBAN and then BIC in the large font,
        ' with the BIC printed even when it is empty.
        If TheCurrency.IBAN <> String.Empty Then
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), LrgFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(TheCurrency.IBAN, LrgFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
          InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + LrgFont.Height
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), LrgFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(TheCurrency.BIC, LrgFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
          InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + LrgFont.Height
        Else ' Use SEK
          ' Without a currency IBAN, the own bank account, IBAN and BIC are printed in the
          ' standard font, as in the local-currency branch.
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(mSetup.BankAccount, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
          InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + StdFont.Height
          If mSetup.IBAN <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
            e.Graphics.DrawString(mSetup.IBAN, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
            InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + StdFont.Height
          End If
          If mSetup.BIC <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
            e.Graphics.DrawString(mSetup.BIC, StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
            InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + StdFont.Height
          End If
        End If
      End If
    End If

    ' Skriv ut momsredovisning
    InvoiceInfoAndFacturingTextY = CInt(TextY)
    ' Starts at TextY, at x 300 beside the bank rows, and only when there is more than one rate.
    ' With a single rate, the percentage goes into the VAT label of the sum block instead.
    If mVatSpecification.Count > 1 Then
      ' Skriv ut moms per procentsats
      For Each VatSpec As VatSpecification In mVatSpecification.Values
        If VatSpec.VatType = VatTypeEnum.Normal Then
          ' Amounts go through GetCurrencyValue, so on a foreign invoice these rows are in the
          ' order's currency, while the band above showed local amounts.
          e.Graphics.DrawString(VatSpec.Percentage.ToString("0.#'%' ", Culture) _
                                & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture) & " (" & mOrders(0).GetCurrencyValue(VatSpec.Amount).ToString("n", Culture) & ") " & mOrders(0).GetCurrencyValue(VatSpec.Vat).ToString("n", Culture), StdFont, Brushes.Black, 300, InvoiceInfoAndFacturingTextY)
        Else
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture) _
                                    & " (" & mOrders(0).GetCurrencyValue(VatSpec.Amount).ToString("n", Culture) & ") " & 0.ToString("n", Culture), StdFont, Brushes.Black, 300, InvoiceInfoAndFacturingTextY)
        End If
        InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      Next
    End If

    ' Reset to TextY: the sum block shares its top row with the bank rows and the VAT breakdown.
    InvoiceInfoAndFacturingTextY = TextY

    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    ' Skriv ut moms och total - om normal moms eller om mer än en moms med Svensk valuta om det är valt.
    If mOrders(0).ExchangeRate = 0 AndAlso RegionalInfo.LocalCurrencyPlacement = RegionalInfo.CurrencyPlacementEnum.NotVisible Then
      ' Om NotVisible IS enabled
      ' Skriv ut Summa
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), StdFont, Brushes.Black, RightMargin - (160), InvoiceInfoAndFacturingTextY)
      ' Columns sit further right than in the other branch: labels at RightMargin - 160, and
      ' amounts in a 110-wide box that ends exactly at RightMargin, since no currency code
      ' follows.
      If NotDeductibleVat Is Nothing Then
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      Else
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      End If
      InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))

      ' Skriv ut moms
      If mVatSpecification.Count = 1 Then
        ' A single rate puts its percentage in the label. Percentage.ToString("0.#") has no
        ' culture argument, so its decimal separator follows the current thread culture; for
        ' example, 12.5 may show as 12.5 or 12,5.
        If mVatSpecification.Values(0).VatType = VatTypeEnum.Normal Then
          e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, RightMargin - (160), InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        Else
          ' A lone non-deductible rate prints a VAT of 0; its Vat was added to Sum above.
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), StdFont, Brushes.Black, RightMargin - 160, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(0.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        End If
      Else
        ' With several rates the label carries no percentage; the breakdown at x 300 gives the
        ' detail.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, RightMargin - (160), InvoiceInfoAndFacturingTextY)
        If NotDeductibleVat Is Nothing Then
          e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        End If
      End If

      ' Skriv ut total
      InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      ' The rule runs to RightMargin, the end of the amount column in this branch.
      e.Graphics.DrawLine(Pens.Black, RightMargin - (160), InvoiceInfoAndFacturingTextY, RightMargin, InvoiceInfoAndFacturingTextY)
      InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + 1
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), BldFont, Brushes.Black, RightMargin - (160), InvoiceInfoAndFacturingTextY)
      ' No currency code is drawn after the total here.
      e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - (110), InvoiceInfoAndFacturingTextY, (110), BldFont.GetHeight(e.Graphics)), Right)
      '+++++++++++++++++++++++++++++++++++++++++++++++++++

      ' Normal behavior. The text "SEK"/"Swedish Krona" is visible.
    Else
      ' Label column for Sum, VAT and Total; it moves further left when a second amount column is
      ' needed.
      Dim XPos As Integer
      XPos = CInt(RightMargin - (200))

      ' Foreign-currency invoice with VAT and a single rate: there is no local-currency band, so
      ' local amounts get an extra column left of the converted ones. With RightMargin 750, labels
      ' start at 400, local amounts end at 560 with the local ISO code at 560, and converted
      ' amounts end at 710.
      If mOrders(0).ExchangeRate <> 0 AndAlso mVatAmount <> 0 AndAlso mVatSpecification.Count = 1 Then

        XPos = CInt(RightMargin - (350))
        ' Skriv ut summa
        InvoiceInfoAndFacturingTextY = CInt(TextY)
        ' Sum and VAT take the same non-deductible adjustment as the other blocks, but in local
        ' amounts.
        If NotDeductibleVat Is Nothing Then
          e.Graphics.DrawString(mNetAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (300), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
          InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
          e.Graphics.DrawString(mVatAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (300), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString((mNetAmount + NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (300), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
          InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
          e.Graphics.DrawString((mVatAmount - NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (300), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        End If

        InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
        ' Matches the 1-unit gap after the rule drawn below, so the local total lines up with the
        ' converted total.
        InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + 1
        e.Graphics.DrawString(mAmount.ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - (300), InvoiceInfoAndFacturingTextY, (110), BldFont.GetHeight(e.Graphics)), Right)
        e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, BldFont, Brushes.Black, RightMargin - (190), InvoiceInfoAndFacturingTextY)
      End If

      ' Back to TextY so labels and converted amounts share rows with the local column.
      InvoiceInfoAndFacturingTextY = CInt(TextY)

      ' Skriv ut summa
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture), StdFont, Brushes.Black, XPos, InvoiceInfoAndFacturingTextY)
      If NotDeductibleVat Is Nothing Then
        ' Converted amounts are right-aligned in the box from RightMargin - 150 to RightMargin -
        ' 40, where the currency code starts.
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      Else
        e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mNetAmount + NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
      End If

      ' Skriv ut moms
      InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      ' Same single-rate and multi-rate label rules as the branch above, drawn at XPos.
      If mVatSpecification.Count = 1 Then
        If mVatSpecification.Values(0).VatType = VatTypeEnum.Normal Then
          e.Graphics.DrawString(mVatSpecification.Values(0).Percentage.ToString("0.#") & "% " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, XPos, InvoiceInfoAndFacturingTextY)
          e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("NotDeductible", Culture), StdFont, Brushes.Black, CSng(XPos), CSng(InvoiceInfoAndFacturingTextY))
          e.Graphics.DrawString(0.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        End If
      Else
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VAT", Culture), StdFont, Brushes.Black, CSng(XPos), CSng(InvoiceInfoAndFacturingTextY))
        If NotDeductibleVat Is Nothing Then
          e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mVatAmount - NotDeductibleVat.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), StdFont.GetHeight(e.Graphics)), Right)
        End If
      End If

      ' Rita strecket
      InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + StdFont.GetHeight(e.Graphics))
      ' Spans from the label column to the currency code, so in the two-column case it also
      ' underlines the local amounts.
      e.Graphics.DrawLine(Pens.Black, CSng(XPos), InvoiceInfoAndFacturingTextY, RightMargin - (40), InvoiceInfoAndFacturingTextY)

      ' Skriv ut total
      InvoiceInfoAndFacturingTextY = InvoiceInfoAndFacturingTextY + 1
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Total", Culture), BldFont, Brushes.Black, CSng(XPos), CSng(InvoiceInfoAndFacturingTextY))
      e.Graphics.DrawString(mOrders(0).GetCurrencyValue(mAmount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(RightMargin - (150), InvoiceInfoAndFacturingTextY, (110), BldFont.GetHeight(e.Graphics)), Right)
      ' After the total comes the local ISO code for a local invoice, or the order's CurrencyISO
      ' otherwise.
      If mOrders(0).ExchangeRate = 0 Then
        e.Graphics.DrawString(RegionalInfo.LocalCurrencyISO, BldFont, Brushes.Black, RightMargin - (40), InvoiceInfoAndFacturingTextY)
      Else
        Dim TheCurrency As Currency
        TheCurrency = mOrders(0).GetCurrency
        e.Graphics.DrawString(mOrders(0).CurrencyISO, BldFont, Brushes.Black, RightMargin - (40), InvoiceInfoAndFacturingTextY)
      End If

    End If

    ' Skriv ut förfallodatum och OCR-nummer
    InvoiceInfoAndFacturingTextY = CInt(InvoiceInfoAndFacturingTextY + (StdFont.GetHeight(e.Graphics) + 10))
    ' The due date row sits one StdFont line plus 10 below the Total row of whichever sum block
    ' ran, on its own beige band. With the earlier numbers: Sum at 928, VAT at 943, rule at 958,
    ' Total at 959, so this row starts at 984 and ends at 999, inside BtmMargin 1000.
    e.Graphics.FillRectangle(Brushes.Beige, 0, InvoiceInfoAndFacturingTextY, e.MarginBounds.Width, StdFont.GetHeight(e.Graphics))
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", Culture), StdFont, Brushes.Black, 0, InvoiceInfoAndFacturingTextY)
    ' Uses the culture's short date pattern and needs DueDate to hold a value.
    e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), StdFont, Brushes.Black, 90, InvoiceInfoAndFacturingTextY)
    ' The KID code is right-aligned across the full margin width on the same row, and left out
    ' when the code is empty.
    If mOrders(0).KidCode <> String.Empty Then
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("KIDCode", Culture) & ": " & mOrders(0).KidCode, StdFont, Brushes.Black, New RectangleF(0, InvoiceInfoAndFacturingTextY, e.MarginBounds.Width, StdFont.GetHeight(e.Graphics)), Right)
    End If

  End Function

#End Region

End Class
