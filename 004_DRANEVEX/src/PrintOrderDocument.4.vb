' Draws each printed page in A5_PrintPage and places the same content twice, as a left copy from x
' 0 and a right copy shifted by about half the printable width plus 20. Header, column titles,
' order info, order lines and totals are laid out top to bottom by advancing a running YPos.
' Footer texts are anchored at the bottom, and their top edge, YDown, limits how far the lines may
' go. mCurrentLine holds the next line index across calls, so when a line does not fit the handler
' sets HasMorePages and the next call redraws the header and resumes at that line. Totals and VAT
' rows are drawn only by the call that finishes the line loop.

Partial Public Class PrintOrderDocument

#Region " Private variables "
#End Region

#Region " Private functions "
  ''' <summary>
  ''' Divides by ExchangeRate and multiplies by ExchangeUnit, e.g. 1000 with rate 10 and unit 100
  ''' gives 10000. If either is zero or negative the value is returned unchanged, which also avoids
  ''' dividing by zero.
  ''' </summary>
  Private Function GetCurrencyValue(ByVal value As Decimal) As Decimal
    If mOrder.Customer.Currency.ExchangeRate > 0 AndAlso mOrder.Customer.Currency.ExchangeUnit > 0 Then
      Return (value / mOrder.Customer.Currency.ExchangeRate) * mOrder.Customer.Currency.ExchangeUnit
    Else
      Return value
    End If
  End Function
#End Region

#Region " Private routines "
  Private Sub A5_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    Dim StringFormatRight As New StringFormat()
    StringFormatRight.Alignment = StringAlignment.Far
    StringFormatRight.FormatFlags = StringFormatFlags.FitBlackBox And StringFormatFlags.NoClip

    Dim StringFormatCenter As New StringFormat()
    StringFormatCenter.Alignment = StringAlignment.Center
    StringFormatCenter.FormatFlags = StringFormatFlags.NoWrap

    ' Field codes are replaced before measuring so the measured height matches the printed footer
    ' text.
    Dim DocumentText As String = ReplaceFieldCodes(mOrderDocument.DocumentText)
    Dim DocumentText2 As String = ReplaceFieldCodes(mOrderDocument.DocumentText2)

    ' YDown is the lower limit for order lines; it starts at a fixed position and is moved up by
    ' the footer block below.
    Dim YDown As Single = 572.6772
    Dim DocumentSum As SizeF
    Dim DocumentSum2 As SizeF
    Dim FirstWidth As Single = e.PageSettings.PrintableArea.Width


    Dim YPos As Integer

    ' The footer is measured only when at least one text is non-empty. The left text is measured
    ' at half the width and the right text 20 narrower, matching its start at half plus 20. YDown
    ' rises by the taller height plus 5, e.g. heights 40 and 25 give 572.6772 - 40 - 5 = 527.6772;
    ' the rule is drawn there and the text 5 below it.
    If DocumentText <> String.Empty OrElse DocumentText2 <> String.Empty Then
      DocumentSum = e.Graphics.MeasureString(DocumentText, StdFont, FirstWidth / 2)
      DocumentSum2 = e.Graphics.MeasureString(DocumentText2, StdFont, ((FirstWidth / 2) - 20))

      If DocumentSum.Height > DocumentSum2.Height Then
        YDown = YDown - DocumentSum.Height - 5
      Else
        YDown = YDown - DocumentSum2.Height - 5
      End If

      e.Graphics.DrawLine(Pens.Black, 0, YDown, FirstWidth, YDown)
      e.Graphics.DrawString(DocumentText, StdFont, Brushes.Black, New RectangleF(New PointF(0, YDown + 5), DocumentSum))
      e.Graphics.DrawString(DocumentText2, StdFont, Brushes.Black, New RectangleF(New PointF((FirstWidth / 2) + 20, YDown + 5), DocumentSum2))
    End If
    ' Counted before anything is drawn, so the first page sees 1 at the order info check.
    mPageCount += 1

    ' The header restarts at 120 on every page, so continuation pages repeat the customer block
    ' and column titles.
    YPos = 120
    e.Graphics.DrawString(mOrder.Customer.Name, BldFont, Brushes.Black, 20, YPos)
    e.Graphics.DrawString(mOrder.Customer.Name, BldFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)

    ' The date and, on the next row, the employee name sit in a 100-wide box ending at each copy's
    ' right edge, on the same rows as the customer name and address.
    e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 100), YPos, 100, StdFont.Height))
    e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, StdFont, Brushes.Black, New RectangleF((FirstWidth - 100), YPos, 100, StdFont.Height))

    YPos += BldFont.Height
    e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 100), YPos, 100, StdFont.Height))
    e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black, New RectangleF((FirstWidth - 100), YPos, 100, StdFont.Height))

    ' The address shares the employee name row because YPos was already advanced past the name.
    ' Empty address, zip/city or phone rows are dropped, and the rows below move up.
    If mOrder.Customer.MailingAddress <> String.Empty Then
      e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, 20, YPos)
      e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)
      YPos += StdFont.Height
    End If

    If mOrder.Customer.MailingZip <> String.Empty OrElse mOrder.Customer.MailingCity <> String.Empty Then
      e.Graphics.DrawString(String.Concat(mOrder.Customer.MailingZip, " ", mOrder.Customer.MailingCity), StdFont, Brushes.Black, 20, YPos)
      e.Graphics.DrawString(String.Concat(mOrder.Customer.MailingZip, " ", mOrder.Customer.MailingCity), StdFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)
      YPos += StdFont.Height
    End If

    If mOrder.Customer.Telephone <> String.Empty OrElse mOrder.Customer.Phone <> String.Empty Then
      e.Graphics.DrawString(String.Concat("Tlf: ", DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone)), StdFont, Brushes.Black, 20, YPos)
      e.Graphics.DrawString(String.Concat("Tlf: ", DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone)), StdFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)
      YPos += StdFont.Height
    End If


    YPos += 10
    ''Utleveringsdato
    If mOrder.DeliveryDate.HasValue Then
      ' The delivery date and the document title share this row; the date uses the pattern
      ' returned by CustomFormats.GetCustomFormat.
      e.Graphics.DrawString(String.Concat("Utleveres: ", mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"))), BldFont, Brushes.Black, 0, YPos)
      e.Graphics.DrawString(String.Concat("Utleveres: ", mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"))), BldFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)
    End If

    ''Dokumenttype og ordrenr
    e.Graphics.DrawString(String.Concat(mOrderDocument.Name, " ", CStr(mOrder.ID)), BldFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 325), YPos, 300, BldFont.Height), StringFormatRight)
    ' The title is right-aligned in a 300-wide box that ends 25 short of the half in the left copy
    ' and at the page edge in the right copy.
    e.Graphics.DrawString(String.Concat(mOrderDocument.Name, " ", CStr(mOrder.ID)), BldFont, Brushes.Black, New RectangleF((FirstWidth - 300), YPos, 300, BldFont.Height), StringFormatRight)

    YPos += BldFont.Height + 5
    e.Graphics.DrawLine(Pens.Black, 0, YPos, FirstWidth, YPos)


    YPos += 1
    ' One yellow band spans both copies. The amount title appears only when prices are printed and
    ' not hidden, and reads Beløp(ink) when PricesWithVat is set.
    e.Graphics.FillRectangle(Brushes.Yellow, 0, YPos, FirstWidth, StdFont.Height)
    e.Graphics.DrawString("Antall", StdFont, Brushes.Black, 0, YPos)
    e.Graphics.DrawString("Antall", StdFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)

    e.Graphics.DrawString("Beskrivelse", StdFont, Brushes.Black, 50, YPos)
    e.Graphics.DrawString("Beskrivelse", StdFont, Brushes.Black, (FirstWidth / 2) + 70, YPos)

    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
      If mOrderDocument.PricesWithVat Then
        ' The amount column is 70 wide and ends at half minus 20 in the left copy and at full
        ' width in the right, leaving a 40-unit gap between the copies.
        e.Graphics.DrawString("Beløp(ink)", StdFont, Brushes.Black, New Rectangle(CInt((FirstWidth / 2) - 90), YPos, 70, StdFont.Height), StringFormatRight)
        e.Graphics.DrawString("Beløp(ink)", StdFont, Brushes.Black, New Rectangle(CInt(FirstWidth - 70), YPos, 70, StdFont.Height), StringFormatRight)
      Else
        e.Graphics.DrawString("Beløp", StdFont, Brushes.Black, New Rectangle(CInt((FirstWidth / 2) - 90), YPos, 70, StdFont.Height), StringFormatRight)
        e.Graphics.DrawString("Beløp", StdFont, Brushes.Black, New Rectangle(CInt(FirstWidth - 70), YPos, 70, StdFont.Height), StringFormatRight)
      End If
    End If

    YPos += StdFont.Height
    e.Graphics.DrawLine(Pens.Black, 0, YPos, FirstWidth, YPos)

    YPos += 5

    ' The order info is drawn only on page 1, wrapped to half the width minus 70; YPos then moves
    ' down by its measured height plus 5.
    If mPageCount = 1 AndAlso mOrder.Info <> String.Empty AndAlso mOrderDocument.PrintOrderInfo Then
      DocumentSum = e.Graphics.MeasureString(mOrder.Info, InfoFont, CInt((FirstWidth / 2) - 70))
      e.Graphics.DrawString(mOrder.Info, InfoFont, Brushes.Black, New RectangleF(New PointF(50, YPos), DocumentSum))
      e.Graphics.DrawString(mOrder.Info, InfoFont, Brushes.Black, New RectangleF(New PointF((FirstWidth / 2) + 70, YPos), DocumentSum))
      YPos = CInt(YPos + DocumentSum.Height)
      YPos += 5
    End If

    While mCurrentLine < mOrderLines.Count
      ' A line is skipped only when all three hold: HideCommentLines is set, the article has
      ' HideOnInvoice, and NetAmount is zero. Skipped lines still advance mCurrentLine.
      If Not (mOrderDocument.HideCommentLines AndAlso mOrderLines(mCurrentLine).Article.HideOnInvoice AndAlso mOrderLines(mCurrentLine).NetAmount = 0) Then
        If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
          ' The note height is measured before the fit test so the whole line, note included, is
          ' kept together on one page.
          DocumentSum = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Info, InfoFont, CInt((FirstWidth / 2) - 70))
        Else
          DocumentSum = New SizeF(0, 0)
        End If

        ' One row, plus one row per serial number, plus the note must end within YDown, e.g. YPos
        ' 300, height 15, two serials and a 30-high note reach 375. If it does not fit, the
        ' handler leaves without advancing mCurrentLine, so the next page starts with this line
        ' and skips the totals.
        If YPos + StdFont.Height + (mOrderLines(mCurrentLine).SerialNumbers.Count * StdFont.Height) + DocumentSum.Height > YDown Then
          e.HasMorePages = True
          Exit Sub
        End If


        ' "0.###" shows up to three decimals without trailing zeros, so 2.5 prints "2.5" and 3
        ' prints "3".
        e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###"), StdFont, Brushes.Black, 0, YPos)
        e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###"), StdFont, Brushes.Black, (FirstWidth / 2) + 20, YPos)
        If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
          ' With prices shown, the description box is half minus 140 wide, so the left box ends at
          ' half minus 90, where the amount column starts. Without prices it widens to reach the
          ' copy's right edge.
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(50, YPos, (FirstWidth / 2) - 140, StdFont.Height))
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF((FirstWidth / 2) + 70, YPos, (FirstWidth / 2) - 140, StdFont.Height))

          ' PricesWithVat chooses Amount, otherwise NetAmount, matching the column title chosen
          ' above.
          If mOrderDocument.PricesWithVat Then
            e.Graphics.DrawString(mOrderLines(mCurrentLine).Amount.ToString("n"), StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 90), YPos, 70, StdFont.Height), StringFormatRight)
            e.Graphics.DrawString(mOrderLines(mCurrentLine).Amount.ToString("n"), StdFont, Brushes.Black, New RectangleF((FirstWidth - 70), YPos, 70, StdFont.Height), StringFormatRight)
          Else
            e.Graphics.DrawString(mOrderLines(mCurrentLine).NetAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 90), YPos, 70, StdFont.Height), StringFormatRight)
            e.Graphics.DrawString(mOrderLines(mCurrentLine).NetAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF((FirstWidth - 70), YPos, 70, StdFont.Height), StringFormatRight)
          End If
        Else
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(50, YPos, (FirstWidth / 2) - 50, StdFont.Height))
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF((FirstWidth / 2) + 70, YPos, (FirstWidth / 2) - 70, StdFont.Height))
        End If
        YPos += StdFont.Height

        ' Each serial number gets its own row, indented under the description.
        For Each cSerialNumber As SerialNumber In mOrderLines(mCurrentLine).SerialNumbers
          e.Graphics.DrawString(cSerialNumber.SerialNumber, StdFont, Brushes.Black, 50, YPos)
          e.Graphics.DrawString(cSerialNumber.SerialNumber, StdFont, Brushes.Black, (FirstWidth / 2) + 70, YPos)
          YPos += StdFont.Height
        Next

        If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
          ' The note is drawn in the size measured before the fit test.
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, InfoFont, Brushes.Black, New RectangleF(New PointF(50, YPos), DocumentSum))
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, InfoFont, Brushes.Black, New RectangleF(New PointF((FirstWidth / 2) + 70, YPos), DocumentSum))
          YPos = CInt(YPos + DocumentSum.Height)
        End If
      End If

      mCurrentLine += 1
    End While

    ' This point is reached only after every line has been drawn or skipped; one blank row
    ' separates the lines from the totals.
    YPos += StdFont.Height

    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
      ' The Totalt label is in a 100-wide box just left of the amount box. The amount is
      ' mOrder.Amount, whatever PricesWithVat says.
      e.Graphics.DrawString("Totalt", BldFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 220), YPos, 100, StdFont.Height), StringFormatRight)
      e.Graphics.DrawString("Totalt", BldFont, Brushes.Black, New RectangleF((FirstWidth - 200), YPos, 100, StdFont.Height), StringFormatRight)
      e.Graphics.DrawString(mOrder.Amount.ToString("n"), BldFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 120), YPos, 100, StdFont.Height), StringFormatRight)
      e.Graphics.DrawString(mOrder.Amount.ToString("n"), BldFont, Brushes.Black, New RectangleF((FirstWidth - 100), YPos, 100, StdFont.Height), StringFormatRight)

      YPos += (StdFont.Height * 2)
      ' Normal VAT rows show the percentage with at most one decimal and the base amount. Other
      ' types are labelled as not deductible. Both put Vat in the amount column, with a 300-wide
      ' label box ending where the amount box begins.
      For Each oVatSpecification As VatSpecification In mOrder.VatSpecification
        If oVatSpecification.VatType = VatTypeEnum.Normal Then
          e.Graphics.DrawString(String.Concat("Herav ", oVatSpecification.Percentage.ToString("0.#"), "% mva (", oVatSpecification.Amount.ToString("n"), ")"), StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 420), YPos, 300, StdFont.Height), StringFormatRight)
          e.Graphics.DrawString(String.Concat("Herav ", oVatSpecification.Percentage.ToString("0.#"), "% mva (", oVatSpecification.Amount.ToString("n"), ")"), StdFont, Brushes.Black, New RectangleF((FirstWidth - 400), YPos, 300, StdFont.Height), StringFormatRight)

          e.Graphics.DrawString(oVatSpecification.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 120), YPos, 100, StdFont.Height), StringFormatRight)
          e.Graphics.DrawString(oVatSpecification.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF((FirstWidth - 100), YPos, 100, StdFont.Height), StringFormatRight)
        Else
          e.Graphics.DrawString(String.Concat("Herav ikke fradragsberettiget (", oVatSpecification.Amount.ToString("n"), ")"), StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 420), YPos, 300, StdFont.Height), StringFormatRight)
          e.Graphics.DrawString(String.Concat("Herav ikke fradragsberettiget (", oVatSpecification.Amount.ToString("n"), ")"), StdFont, Brushes.Black, New RectangleF((FirstWidth - 400), YPos, 300, StdFont.Height), StringFormatRight)
          e.Graphics.DrawString(oVatSpecification.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(((FirstWidth / 2) - 120), YPos, 100, StdFont.Height), StringFormatRight)
          e.Graphics.DrawString(oVatSpecification.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF((FirstWidth - 100), YPos, 100, StdFont.Height), StringFormatRight)
        End If
        YPos += StdFont.Height
      Next
    End If
  End Sub
#End Region

End Class
