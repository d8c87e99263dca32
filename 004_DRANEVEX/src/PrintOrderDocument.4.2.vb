' Draws an order onto an A5 print page as two identical copies side by side: everything in the
' left half is repeated in the right half, offset by half the printable width. A5_PrintPage is a
' PrintPage handler that runs once per physical page. Two fields carry state between its calls:
' mPageCount counts pages and mCurrentLine marks the next order line to print. When a line does
' not fit, the handler sets HasMorePages and returns, and the next call resumes from the same
' line. GetCurrencyValue converts an amount using the customer's currency rate and unit.
Imports System.Drawing.Printing
Imports C1.C1Pdf

Partial Public Class PrintOrderDocument


  ''' <summary>
  ''' Divides by ExchangeRate, then multiplies by ExchangeUnit, so a rate of 950 per unit of 100
  ''' turns 1000 into about 105.26. If either value is zero or negative, the amount is returned
  ''' unchanged, which also avoids dividing by zero.
  ''' </summary>
  Private Function GetCurrencyValue(ByVal value As Decimal) As Decimal
    If mOrder.Customer.Currency.ExchangeRate > 0 AndAlso mOrder.Customer.Currency.ExchangeUnit > 0 Then
      Return value / mOrder.Customer.Currency.ExchangeRate * mOrder.Customer.Currency.ExchangeUnit
    Else
      Return value
    End If
  End Function


  ''' <summary>
  ''' Every page repeats the customer block, column header and footer text. Only page one gets the
  ''' order info, and only the page where the line loop finishes gets the totals. mCurrentLine and
  ''' mPageCount are read and advanced here, so they must hold their start values when printing
  ''' begins.
  ''' </summary>
  Private Sub A5_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
    ' FormatFlags is cleared so the right-aligned text may wrap inside its rectangle.
    Dim RightAlign As New StringFormat
    RightAlign.Alignment = StringAlignment.Far
    RightAlign.FormatFlags = 0
    Dim CenterTruncate As New StringFormat
    CenterTruncate.Alignment = StringAlignment.Center
    CenterTruncate.FormatFlags = StringFormatFlags.NoWrap

    Dim sHeader As String = ReplaceFieldCodes(mOrderDocument.DocumentText)
    Dim sHeader2 As String = ReplaceFieldCodes(mOrderDocument.DocumentText2)

    Dim Y As Single = 572.6772
    ' This holds the full printable width, not a margin. Half of it separates the left copy from
    ' the right copy.
    Dim LfMargin As Single = e.PageSettings.PrintableArea.Width

    ' The taller of the two measured footer blocks sets how far Y moves up. For example, heights
    ' of 40 and 60 give Y = 572.6772 - 60 - 5 = 507.6772, so neither block overlaps the other or
    ' the page bottom.
    If sHeader <> String.Empty OrElse sHeader2 <> String.Empty Then
      Dim s1 As SizeF = e.Graphics.MeasureString(sHeader, StdFont, LfMargin / 2)
      Dim s2 As SizeF = e.Graphics.MeasureString(sHeader2, StdFont, LfMargin / 2 - 20)
      If s1.Height > s2.Height Then
        Y = Y - s1.Height - 5
      Else
        Y = Y - s2.Height - 5
      End If
      e.Graphics.DrawLine(Pens.Black, 0, Y, LfMargin, Y)
      e.Graphics.DrawString(sHeader, StdFont, Brushes.Black, New RectangleF(New PointF(0, Y + 5), s1))
      ' The second footer block starts 20 past the midpoint and is measured 20 narrower, so it
      ' ends at the right edge of the printable width.
      e.Graphics.DrawString(sHeader2, StdFont, Brushes.Black, New RectangleF(New PointF(LfMargin / 2 + 20, Y + 5), s2))
    End If

    ' The counter is bumped before the order-info check, so the first call sees 1.
    mPageCount += 1
    ' ty is the vertical cursor and restarts at 120 on every page. Each block below advances it by
    ' the height it used.
    Dim ty As Integer = 120
    e.Graphics.DrawString(mOrder.Customer.Name, BldFont, Brushes.Black, 20, ty)
    e.Graphics.DrawString(mOrder.Customer.Name, BldFont, Brushes.Black, LfMargin / 2 + 20, ty)
    e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, StdFont, Brushes.Black,
                          New RectangleF(LfMargin / 2 - 100, ty, 100, StdFont.Height))
    e.Graphics.DrawString(mOrder.OrderDate.ToShortDateString, StdFont, Brushes.Black,
                          New RectangleF(LfMargin - 100, ty, 100, StdFont.Height))
    ty += BldFont.Height

    ' ty is not advanced after the employee name, so the mailing address shares this row on the
    ' left side of each copy.
    e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black,
                          New RectangleF(LfMargin / 2 - 100, ty, 100, StdFont.Height))
    e.Graphics.DrawString(mOrder.Employee.Name, StdFont, Brushes.Black,
                          New RectangleF(LfMargin - 100, ty, 100, StdFont.Height))
    If mOrder.Customer.MailingAddress <> String.Empty Then
      e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, 20, ty)
      e.Graphics.DrawString(mOrder.Customer.MailingAddress, StdFont, Brushes.Black, LfMargin / 2 + 20, ty)
      ty += StdFont.Height
    End If
    If mOrder.Customer.MailingZip <> String.Empty OrElse mOrder.Customer.MailingCity <> String.Empty Then
      e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, StdFont, Brushes.Black, 20, ty)
      e.Graphics.DrawString(mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity, StdFont, Brushes.Black, LfMargin / 2 + 20, ty)
      ty += StdFont.Height
    End If
    ' The row is printed when either number is present. DivideByComma receives both values.
    If mOrder.Customer.Telephone <> String.Empty OrElse mOrder.Customer.Phone <> String.Empty Then
      e.Graphics.DrawString("Tlf: " & DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone), StdFont, Brushes.Black, 20, ty)
      e.Graphics.DrawString("Tlf: " & DivideByComma(mOrder.Customer.Telephone, mOrder.Customer.Phone), StdFont, Brushes.Black, LfMargin / 2 + 20, ty)
      ty += StdFont.Height
    End If

    ty += 10
    If mOrder.DeliveryDate IsNot Nothing Then
      ' The date format comes from CustomFormats, with "d" passed as its third argument.
      e.Graphics.DrawString("Utleveres: " & mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")), BldFont, Brushes.Black, 0, ty)
      e.Graphics.DrawString("Utleveres: " & mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")), BldFont, Brushes.Black, LfMargin / 2 + 20, ty)
    End If
    ' The document name and order ID are right-aligned in a 300-wide box. On the left copy that
    ' box ends 25 short of the midpoint; on the right copy it ends at the page edge.
    e.Graphics.DrawString(mOrderDocument.Name & " " & mOrder.ID, BldFont, Brushes.Black, New RectangleF(LfMargin / 2 - 325, ty, 300, BldFont.Height), RightAlign)
    e.Graphics.DrawString(mOrderDocument.Name & " " & mOrder.ID, BldFont, Brushes.Black, New RectangleF(LfMargin - 300, ty, 300, BldFont.Height), RightAlign)
    ty += (BldFont.Height + 5)

    e.Graphics.DrawLine(Pens.Black, 0, ty, LfMargin, ty)
    ty += 1

    ' The yellow band is exactly one StdFont row high and sits behind the column headings.
    e.Graphics.FillRectangle(Brushes.Yellow, 0, ty, LfMargin, StdFont.Height)
    e.Graphics.DrawString("Antall", StdFont, Brushes.Black, 0, ty)
    e.Graphics.DrawString("Antall", StdFont, Brushes.Black, LfMargin / 2 + 20, ty)
    e.Graphics.DrawString("Beskrivelse", StdFont, Brushes.Black, 50, ty)
    e.Graphics.DrawString("Beskrivelse", StdFont, Brushes.Black, LfMargin / 2 + 70, ty)
    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
      If mOrderDocument.PricesWithVat Then
        e.Graphics.DrawString("Beløp(ink)", StdFont, Brushes.Black, New Rectangle(CInt(LfMargin / 2 - 90), ty, 70, StdFont.Height), RightAlign)
        e.Graphics.DrawString("Beløp(ink)", StdFont, Brushes.Black, New Rectangle(CInt(LfMargin - 70), ty, 70, StdFont.Height), RightAlign)
      Else
        e.Graphics.DrawString("Beløp", StdFont, Brushes.Black, New Rectangle(CInt(LfMargin / 2 - 90), ty, 70, StdFont.Height), RightAlign)
        e.Graphics.DrawString("Beløp", StdFont, Brushes.Black, New Rectangle(CInt(LfMargin - 70), ty, 70, StdFont.Height), RightAlign)
      End If
    End If
    ty += StdFont.Height
    e.Graphics.DrawLine(Pens.Black, 0, ty, LfMargin, ty)
    ty += 5


    ' Order info is limited to the first page, so a resumed page does not repeat it.
    If mPageCount = 1 AndAlso mOrder.Info <> String.Empty AndAlso mOrderDocument.PrintOrderInfo Then
      Dim s As SizeF = e.Graphics.MeasureString(mOrder.Info, InfoFont, LfMargin / 2 - 70)
      e.Graphics.DrawString(mOrder.Info, InfoFont, Brushes.Black, New RectangleF(New PointF(50, ty), s))
      e.Graphics.DrawString(mOrder.Info, InfoFont, Brushes.Black, New RectangleF(New PointF(LfMargin / 2 + 70, ty), s))
      ty = ty + s.Height
      ty += 5
    End If

    Dim Lines As SizeF
    While mCurrentLine < mOrderLines.Count
      If Not mOrderDocument.HideCommentLines OrElse Not mOrderLines(mCurrentLine).Article.HideOnInvoice OrElse mOrderLines(mCurrentLine).NetAmount <> 0 Then

        If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
          ' The info block is measured before the fit check, so its height counts toward the space
          ' this line needs.
          Lines = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Info, InfoFont, LfMargin / 2 - 70)
        Else
          Lines = New SizeF(0, 0)
        End If
        ' The space needed is one row, plus one row per serial number, plus the info height. With
        ' ty 500, a row height of 15, three serials and info 20, that gives 500 + 15 + 45 + 20 =
        ' 580, which is more than 572.68, so a new page is requested. mCurrentLine is not
        ' advanced, so this line starts the next page.
        If ty + StdFont.Height + mOrderLines(mCurrentLine).SerialNumbers.Count * StdFont.Height + Lines.Height > Y Then
          e.HasMorePages = True
          Exit Sub
        End If
        e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###"), StdFont, Brushes.Black, 0, ty)
        e.Graphics.DrawString(mOrderLines(mCurrentLine).Count.ToString("0.###"), StdFont, Brushes.Black, LfMargin / 2 + 20, ty)
        ' When the amount column is shown, the description box is 90 narrower on the left copy and
        ' 70 narrower on the right, so it stops before the amount rectangle.
        If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(50, ty, LfMargin / 2 - 140, StdFont.Height))
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(LfMargin / 2 + 70, ty, LfMargin / 2 - 140, StdFont.Height))
          If mOrderDocument.PricesWithVat Then
            e.Graphics.DrawString(mOrderLines(mCurrentLine).Amount.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin / 2 - 90, ty, 70, StdFont.Height), RightAlign)
            e.Graphics.DrawString(mOrderLines(mCurrentLine).Amount.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin - 70, ty, 70, StdFont.Height), RightAlign)
          Else
            e.Graphics.DrawString(mOrderLines(mCurrentLine).NetAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin / 2 - 90, ty, 70, StdFont.Height), RightAlign)
            e.Graphics.DrawString(mOrderLines(mCurrentLine).NetAmount.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin - 70, ty, 70, StdFont.Height), RightAlign)
          End If
        Else
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(50, ty, LfMargin / 2 - 50, StdFont.Height))
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(LfMargin / 2 + 70, ty, LfMargin / 2 - 70, StdFont.Height))
        End If
        ty += StdFont.Height
        ' Each serial number gets its own row, indented to the description column.
        For Each sn As SerialNumber In mOrderLines(mCurrentLine).SerialNumbers
          e.Graphics.DrawString(sn.lv, StdFont, Brushes.Black, 50, ty)
          e.Graphics.DrawString(sn.lv, StdFont, Brushes.Black, LfMargin / 2 + 70, ty)
          ty += StdFont.Height
        Next
        If mOrderLines(mCurrentLine).Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, InfoFont, Brushes.Black, New RectangleF(New PointF(50, ty), Lines))
          e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, InfoFont, Brushes.Black, New RectangleF(New PointF(LfMargin / 2 + 70, ty), Lines))
          ty = ty + Lines.Height
        End If

      End If
      mCurrentLine += 1
    End While

    ' This point is reached only after every line has been drawn, so totals appear only on the
    ' last page.
    ty += StdFont.Height
    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
      e.Graphics.DrawString("Totalt", BldFont, Brushes.Black, New RectangleF(LfMargin / 2 - 220, ty, 100, StdFont.Height), RightAlign)
      e.Graphics.DrawString("Totalt", BldFont, Brushes.Black, New RectangleF(LfMargin - 200, ty, 100, StdFont.Height), RightAlign)
      e.Graphics.DrawString(mOrder.Amount.ToString("n"), BldFont, Brushes.Black, New RectangleF(LfMargin / 2 - 120, ty, 100, StdFont.Height), RightAlign)
      e.Graphics.DrawString(mOrder.Amount.ToString("n"), BldFont, Brushes.Black, New RectangleF(LfMargin - 100, ty, 100, StdFont.Height), RightAlign)
      ty += StdFont.Height * 2
      ' VAT entries of type includeVat show their percentage and base amount. Any other type gets
      ' the non-deductible label with its base. Both kinds put the VAT figure in the rightmost
      ' 100-wide column and advance one row.
      For Each vs As VatSpecification In mOrder.VatSpecification
        If vs.VatType = VatType.includeVat Then
          e.Graphics.DrawString("Herav " & vs.Percentage.ToString("0.#") & "% mva (" & vs.Amount.ToString("n") & ")",
                          StdFont, Brushes.Black, New RectangleF(LfMargin / 2 - 420, ty, 300, StdFont.Height), RightAlign)
          e.Graphics.DrawString("Herav " & vs.Percentage.ToString("0.#") & "% mva (" & vs.Amount.ToString("n") & ")",
                          StdFont, Brushes.Black, New RectangleF(LfMargin - 400, ty, 300, StdFont.Height), RightAlign)
          e.Graphics.DrawString(vs.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin / 2 - 120, ty, 100, StdFont.Height), RightAlign)
          e.Graphics.DrawString(vs.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin - 100, ty, 100, StdFont.Height), RightAlign)
        Else
          e.Graphics.DrawString("Herav ikke fradragsberettiget (" & vs.Amount.ToString("n") & ")",
                          StdFont, Brushes.Black, New RectangleF(LfMargin / 2 - 420, ty, 300, StdFont.Height), RightAlign)
          e.Graphics.DrawString("Herav ikke fradragsberettiget (" & vs.Amount.ToString("n") & ")",
                          StdFont, Brushes.Black, New RectangleF(LfMargin - 400, ty, 300, StdFont.Height), RightAlign)
          e.Graphics.DrawString(vs.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin / 2 - 120, ty, 100, StdFont.Height), RightAlign)
          e.Graphics.DrawString(vs.Vat.ToString("n"), StdFont, Brushes.Black, New RectangleF(LfMargin - 100, ty, 100, StdFont.Height), RightAlign)
        End If
        ty += StdFont.Height
      Next
    End If
  End Sub


End Class
