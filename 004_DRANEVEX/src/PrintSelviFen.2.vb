' Prints one page of the till's cash-up report each time the print engine raises PrintPage, and
' asks for further pages until every section is out. The first page carries the shop header; after
' that a loop walks numbered sections starting at mCurrentPrintItem and draws each one from the
' day's orders, payments, counts and log queries. Before drawing, a section checks the height left
' on the page. When it runs out, the handler sets HasMorePages and returns without advancing, so
' the next call resumes at the same section and, through mCurrentPrintSubItem, at the same row.
' The header needs mPageCount to be 0 before the first page, and sections need
' mCurrentPrintSubItem to be -1 on entry.
Imports System.Drawing.Printing
Imports PELLANOR
Imports DRANEVEX.Entities
Imports DRANEVEX.GeneratedStoredProcedures

Partial Public Class PrintSelviFen

  ''' <summary>
  ''' Handles one printed page. Only the class fields mPageCount, mCurrentPrintItem and
  ''' mCurrentPrintSubItem survive between calls; y, fonts and formats start again on every page.
  ''' Each call therefore rebuilds all sums from mSelviFen and the logs.
  ''' </summary>
  Private Sub Bong_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    ' The header block below prints only when this counter reaches 1, so it has to be 0 before the
    ' print job starts.
    mPageCount += 1

    ' lFormat centres text and keeps it on one line, for headings and the grand-total columns.
    ' lFormatNoCut right-aligns text so amounts end flush with the right edge of their rectangle.
    Dim lFormat, lFormatNoCut As New StringFormat()
    lFormat.Alignment = StringAlignment.Center
    lFormat.FormatFlags = StringFormatFlags.NoWrap
    lFormatNoCut.Alignment = StringAlignment.Far
    ' Setting the flags to Nothing clears all StringFormatFlags, so right-aligned amounts may wrap
    ' instead of being clipped to one line.
    lFormatNoCut.FormatFlags = Nothing

    Dim fnt As New Font("Arial", 10)
    Dim fntBold As New Font("Arial", 10, FontStyle.Bold)

    Dim x = 0
    Dim y = 0

    ' Printable area of the page. Every section compares y against height to decide whether it
    ' still fits.
    Dim width As Integer = e.Graphics.VisibleClipBounds.Width
    Dim height As Integer = e.Graphics.VisibleClipBounds.Height

    ' Caps the layout width at 350 units, so on a wider page the report keeps the narrow receipt
    ' layout. The amount columns sit at width-100 and width-170, so with 350 the amounts end at
    ' 350 and the counts end at 250.
    If width > 350 Then width = 350

    ' Shop header, report title and till id are drawn on the first page only. Later pages start
    ' directly with the section being resumed.
    If mPageCount = 1 Then


      Dim img As Image = mSetup.Logo
      Dim maxHeight As Integer = 80
      Dim imgWidth As Integer
      Dim imgX As Integer

      If img IsNot Nothing Then
        ' Scales the logo to a fixed height of 80 while keeping its aspect ratio. For example, a
        ' 400x100 image gives 80*400/100 = 320 wide.
        imgWidth = CInt((maxHeight * img.Width) / img.Height)
        ' A logo that would be wider than 280 is shrunk to 260 wide and its height is recomputed
        ' from the aspect ratio. The 400x100 example becomes 260 wide and 260*100/400 = 65 high.
        If imgWidth > 280 Then
          imgWidth = 260
          maxHeight = CInt((imgWidth * img.Height) / img.Width)
        End If

        ' Centres the logo across the capped width. With width 350, x 0 and imgWidth 260: 175 -
        ' 130 = 45.
        imgX = CInt(((width - x) / 2) - (imgWidth / 2) + x)

        e.Graphics.DrawImage(img, New RectangleF(imgX, y, imgWidth, maxHeight))
        ' Only the logo's final height moves y down, so text starts right under the image whatever
        ' scaling was applied.
        y += maxHeight
      End If

      e.Graphics.DrawString(mSetup.Name, fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormat)
      y += fnt.Height

      If mSetup.Name2 <> String.Empty Then
        e.Graphics.DrawString(mSetup.Name2, fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormat)
        y += fnt.Height
      End If

      e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormat)
      y += fnt.Height

      e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormat)
      y += fnt.Height

      y += 10

      ' A Z report shows the cash-up number, posting date and settlement time from the record. An
      ' X report shows only the current clock time, because it is an interim printout.
      If mZReport = True Then
        e.Graphics.DrawString("Z-rapport " & mSelviFen.CashSpecificationNo, New Font("Arial", 15), Brushes.Black, New RectangleF(x, y, width, New Font("Arial", 15).Height), lFormat)
        y += New Font("Arial", 15).Height

        y += 10

        e.Graphics.DrawString("Posteringsdato: " & mSelviFen.PostingDate.ToString("d"), fnt, Brushes.Black, 0, y)
        y += fnt.Height + 5
        e.Graphics.DrawString("Oppgjort: " & mSelviFen.DateTime.ToString("dd.MM.yy kl. HH.mm"), fnt, Brushes.Black, 0, y)
        y += fnt.Height
      Else
        e.Graphics.DrawString("X-rapport", New Font("Arial", 15), Brushes.Black, New RectangleF(x, y, width, New Font("Arial", 15).Height), lFormat)
        y += New Font("Arial", 15).Height

        y += 10

        e.Graphics.DrawString(Now.ToString("d. MMM yyyy kl. HH.mm"), fnt, Brushes.Black, 0, y)
        y += fnt.Height
      End If


      ' The till-id line is printed only when the record belongs to a group with a positive id. It
      ' joins the licence number and the group id with a dash.
      If mSelviFen.SelviFenGroup.ID > 0 Then
        y += 5
        e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFen.SelviFenGroup.ID & " (" & mSelviFen.SelviFenGroup.Name & ")", fnt, Brushes.Black, 0, y)
        y += fnt.Height
      End If

      y += 10
    End If

    ' Sets the start of the period used by every log query below. It tries the previous cash-up
    ' time first, then the first log entry for this group, and finally the current time. After
    ' this block it always holds a value.
    Dim dtLastSelviFen As DateTime? = mSelviFen.GetLastSelviFenDateTime

    If Not dtLastSelviFen.HasValue Then
      dtLastSelviFen = Log.GetFirstLogDate(mSelviFen.SelviFenGroup.ID)

      If Not dtLastSelviFen.HasValue Then
        dtLastSelviFen = Now
      End If
    End If

    ' Sections 0 to 35 are tried in order. An index that matches no Case draws nothing and simply
    ' advances. The loop ends after the last section, so a page that returns from inside it leaves
    ' mCurrentPrintItem pointing at unfinished work.
    While mCurrentPrintItem <= 35
      ' Each Case either finishes its section and falls through to the increment at the bottom, or
      ' returns early with HasMorePages set. Work inside a section that was already drawn on a
      ' previous page is skipped by way of mCurrentPrintSubItem.
      Select Case mCurrentPrintItem
        ' The opening section has no room check; it is drawn right after the header on the first
        ' page.
        Case 0

          ' The cash block, a Z report only, shows opening float, cash in or out, cash tips, the
          ' expected cash balance, the counted cash and the difference, each separated by rules.
          If mZReport Then
            e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)
            y += 5
            If mSelviFen.Balance <> 0 Then
              e.Graphics.DrawString("Veksel", fnt, Brushes.Black, 0, y)
              e.Graphics.DrawString(mSelviFen.Balance.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
              y += fnt.Height
            End If
            e.Graphics.DrawString("Inn/ut kontanter", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(mSelviFen.CorrectSalesCash.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            y += fnt.Height
            If mSelviFen.ExtraAmountCash <> 0 Then
              e.Graphics.DrawString("Herav kontanttips", fnt, Brushes.Black, 0, y)
              e.Graphics.DrawString(mSelviFen.ExtraAmountCash.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width - 90, fnt.Height), lFormatNoCut)
              y += fnt.Height
            End If
            e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)
            y += 5
            e.Graphics.DrawString("Kontantbeholdning", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(mSelviFen.CalculatedNewBalance.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            ' Leaves a blank line between the calculated balance and the counted cash, using twice
            ' the measured font height.
            y += CInt(fnt.GetHeight(e.Graphics) * 2)
            e.Graphics.DrawString("Opptalte kontanter", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(mSelviFen.CountedCash.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            y += fnt.Height

            e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)
            y += 5
            e.Graphics.DrawString("Diff i kasse", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(mSelviFen.Difference.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            y += fnt.Height
            e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)


            ' A non-blank comment is boxed. The box height is one label line plus the wrapped
            ' comment height plus 8 units of padding, measured at width-10 so that it matches the
            ' text rectangle drawn at x=10.
            If Not String.IsNullOrWhiteSpace(mSelviFen.Comment) Then
              Dim sz As System.Drawing.SizeF = e.Graphics.MeasureString(mSelviFen.Comment, fnt, width - 10)
              e.Graphics.DrawRectangle(System.Drawing.Pens.Black, x, y, width - x, CSng(fnt.GetHeight(e.Graphics) + 8.0F + CSng(sz.Height)))
              e.Graphics.DrawString("Kommentar", New Font("Arial", 8), Brushes.Black, 0, y + 1)
              y += CInt(fnt.GetHeight(e.Graphics) + 4.0F)
              e.Graphics.DrawString(mSelviFen.Comment, fnt, Brushes.Black, New RectangleF(10, y, sz.Width, sz.Height))
              y += CInt(sz.Height + 4.0F)
            End If

            ' The 40-unit gap leaves room above the rule for a handwritten signature; the name of
            ' the employee who counted goes under the rule.
            y += 40

            e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)

            y += 2

            e.Graphics.DrawString("Opptalt av " & mSelviFen.Employee.GetFullNameOrName(), fnt, Brushes.Black, 0, y)
            y += fnt.Height

            y += 20

          End If

          ' Both report types end this section with the heading for the mandatory receipt figures.
          e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)
          y += 1
          e.Graphics.DrawString("Lovpålagt informasjon fra dagens kvitteringer", fntBold, Brushes.Black, 0, y)
          y += CInt(fntBold.GetHeight(e.Graphics))
          y += 7

        Case 2

          y += 10

          ' Sections like this one draw a single line and keep no sub-position. If the line does
          ' not fit, the whole section is redone on the next page, including the 10-unit gap.
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Totalt kontantsalg", fnt, Brushes.Black, 0, y)
          Dim total As Decimal = 0
          For Each oOrder As Order In mSelviFen.Orders
            For Each oLine As OrderLine In oOrder.OrderLines
              ' Cash sales exclude prepayment, gift-card and centralised gift-card articles. The
              ' same three-way filter is used for the group and VAT breakdowns so that their
              ' totals agree with this line.
              If oLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso oLine.Article.ID <> mSetup.GiftCardArticleID AndAlso oLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                total += oLine.Amount
              End If
            Next
          Next
          e.Graphics.DrawString(total.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 3

          ' Maps posting group id to a second map of order id to amount. The count printed per
          ' group is the number of distinct orders that touched it, not the number of lines.
          Dim sales As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
          For Each oOrder As Order In mSelviFen.Orders
            For Each oLine As OrderLine In oOrder.OrderLines
              If oLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso oLine.Article.ID <> mSetup.GiftCardArticleID AndAlso oLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                Dim summary As Dictionary(Of Integer, Decimal)
                ' Example: order 7 has lines of 50 and 30 in group 2, and order 9 has a line of 20
                ' in the same group. Group 2 then holds {7: 80, 9: 20}, which prints as count 2
                ' and sum 100.
                If sales.TryGetValue(oLine.Article.PostingGroup.ID, summary) Then
                  If summary.ContainsKey(oOrder.ID) Then
                    summary(oOrder.ID) += oLine.Amount
                  Else
                    summary.Add(oOrder.ID, oLine.Amount)
                  End If
                Else
                  summary = New Dictionary(Of Integer, Decimal)()
                  summary.Add(oOrder.ID, oLine.Amount)
                  sales.Add(oLine.Article.PostingGroup.ID, summary)
                End If
              End If
            Next
          Next

          ' A sub-position of -1 means the heading has not been printed yet. Setting it to 0
          ' afterwards stops a resumed page from repeating the heading.
          If mCurrentPrintSubItem = -1 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Kontantsalg pr hovedgruppe", fnt, Brushes.Black, 0, y)
            mCurrentPrintSubItem = 0
          End If

          If sales.Count > 0 Then
            y += fnt.Height

            ' Copies the keys into an array so that mCurrentPrintSubItem can index the same group
            ' on the next page. This depends on the rebuilt dictionary producing its keys in the
            ' same order each time.
            Dim prev(sales.Keys.Count - 1) As Integer
            sales.Keys.CopyTo(prev, 0)

            ' The loop variable is the class field itself, so the row index reached is kept when
            ' the page runs out and the next call resumes from that row.
            For mCurrentPrintSubItem = mCurrentPrintSubItem To prev.Length - 1

              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If

              Dim summary As Dictionary(Of Integer, Decimal) = sales(prev(mCurrentPrintSubItem))
              Dim pg As New PostingGroup(prev(mCurrentPrintSubItem))
              e.Graphics.DrawString(pg.Name, New Font("Arial", 10), Brushes.Black, New RectangleF(10, y, 100, fnt.Height))
              ' The count goes into the 70-wide column ending at width-170+70, and the sum into
              ' the 100-wide column ending at the right edge.
              e.Graphics.DrawString(summary.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
              e.Graphics.DrawString(summary.Sum(Function(item As KeyValuePair(Of Integer, Decimal)) item.Value).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
              y += CInt(fnt.GetHeight(e.Graphics))
            Next
          Else
            ' With no qualifying lines, a zero count and zero amount are printed on the heading
            ' line itself, because y was not advanced past it.
            e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
            y += CInt(fnt.GetHeight(e.Graphics))
          End If

        Case 4

          ' Maps payment type to a list of amounts. The printed count is the list length and the
          ' printed total its sum.
          Dim sales As New Dictionary(Of Integer, List(Of Decimal))()
          Dim summary As List(Of Decimal)
          For Each oOrder As Order In mSelviFen.Orders
            ' nRest starts at the order amount and drops by every payment, so once the payments
            ' are summed it holds the part not covered by payments.
            Dim nRest As Decimal = oOrder.Amount
            Dim nCash As Decimal = 0
            Dim nCredit As Decimal = 0
            Dim nTip As Decimal = 0

            For Each oPayment As CashPayment In oOrder.CashPayments
              nRest -= oPayment.Amount

              Select Case oPayment.CashPaymentType
                Case CashPayment.CashPaymentTypeEnum.Cash
                  nCash += oPayment.Amount
                Case CashPayment.CashPaymentTypeEnum.Credit
                  nCredit += oPayment.Amount
                ' Types other than cash and credit are recorded one entry per payment, and any tip
                ' on them is collected for the adjustment below.
                Case Else
                  If sales.TryGetValue(oPayment.CashPaymentType, summary) Then
                    summary.Add(oPayment.Amount)
                  Else
                    summary = New List(Of Decimal)()
                    summary.Add(oPayment.Amount)
                    sales.Add(oPayment.CashPaymentType, summary)
                  End If

                  If oPayment.Tip <> 0 Then
                    nTip += oPayment.Tip
                  End If
              End Select
            Next

            ' For orders that are not refund notes, the uncovered rest plus the tips is folded
            ' into credit when the order has any credit payment, and into cash otherwise. Example:
            ' order 280 paid with 300 cash gives nRest -20 and cash 300 - 20 = 280, so the change
            ' given is removed.
            If Not oOrder.RefundNote Then
              ' Example with tips: order 500 paid by a card-type payment of 520 with tip 20. nRest
              ' is -20 and nTip 20, so cash gets -20 + 20 = 0 and no cash entry is added.
              If nCredit <> 0 Then
                nCredit += nRest + nTip
              Else
                nCash += nRest + nTip
              End If
            End If

            ' Cash and credit add at most one entry per order, and only when non-zero. Their
            ' counts are therefore numbers of orders, while other types count individual payments.
            If nCredit <> 0 Then
              If sales.TryGetValue(CashPayment.CashPaymentTypeEnum.Credit, summary) Then
                summary.Add(nCredit)
              Else
                summary = New List(Of Decimal)()
                summary.Add(nCredit)
                sales.Add(CashPayment.CashPaymentTypeEnum.Credit, summary)
              End If
            End If

            If nCash <> 0 Then
              If sales.TryGetValue(CashPayment.CashPaymentTypeEnum.Cash, summary) Then
                summary.Add(nCash)
              Else
                summary = New List(Of Decimal)()
                summary.Add(nCash)
                sales.Add(CashPayment.CashPaymentTypeEnum.Cash, summary)
              End If
            End If



          Next

          If mCurrentPrintSubItem = -1 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Betalingsmidler", fnt, Brushes.Black, 0, y)
            mCurrentPrintSubItem = 0
          End If

          If sales.Count > 0 Then
            y += fnt.Height

            Dim prev(sales.Keys.Count - 1) As Integer
            sales.Keys.CopyTo(prev, 0)

            Dim sTypeName As String

            ' Same resumable row loop as the group section, here indexed over payment-type keys.
            For mCurrentPrintSubItem = mCurrentPrintSubItem To prev.Length - 1

              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If

              Dim summaryDecimals As List(Of Decimal) = sales(prev(mCurrentPrintSubItem))

              sTypeName = CashPayment.GetLocalizedName(prev(mCurrentPrintSubItem), Nothing)

              e.Graphics.DrawString(sTypeName, fnt, Brushes.Black, New RectangleF(10, y, 100, fnt.Height))
              ' The count column shows how many entries the list holds. For cash and credit that
              ' is orders; for other types it is payments.
              e.Graphics.DrawString(summaryDecimals.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
              e.Graphics.DrawString(summaryDecimals.Sum(Function(item As Decimal) item).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
              y += CInt(fnt.GetHeight(e.Graphics))
            Next
          Else
            e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
            y += CInt(fnt.GetHeight(e.Graphics))
          End If

        Case 5

          'Betalingsmidler pr. ansatt
          Dim sales As New Dictionary(Of Integer, Dictionary(Of Integer, List(Of Decimal)))()
          ' Same payment split as the previous section, but nested under the order's employee id,
          ' giving employee id to payment type to amounts.
          Dim summary As List(Of Decimal)
          Dim summary2 As Dictionary(Of Integer, List(Of Decimal))
          For Each oOrder As Order In mSelviFen.Orders
            Dim nRest As Decimal = oOrder.Amount
            Dim nCash As Decimal = 0
            Dim nCredit As Decimal = 0
            Dim nTip As Decimal = 0

            For Each oPayment As CashPayment In oOrder.CashPayments
              nRest -= oPayment.Amount

              Select Case oPayment.CashPaymentType
                Case CashPayment.CashPaymentTypeEnum.Cash
                  nCash += oPayment.Amount
                Case CashPayment.CashPaymentTypeEnum.Credit
                  nCredit += oPayment.Amount
                Case Else
                  ' When an employee's first entry is created, both the inner list and the inner
                  ' map are built before the employee is added to the outer map.
                  If sales.TryGetValue(oOrder.Employee.ID, summary2) Then
                    If summary2.TryGetValue(oPayment.CashPaymentType, summary) Then
                      summary.Add(oPayment.Amount)
                    Else
                      summary = New List(Of Decimal)()
                      summary.Add(oPayment.Amount)
                      summary2.Add(oPayment.CashPaymentType, summary)
                    End If
                  Else
                    summary = New List(Of Decimal)()
                    summary.Add(oPayment.Amount)
                    summary2 = New Dictionary(Of Integer, List(Of Decimal))()
                    summary2.Add(oPayment.CashPaymentType, summary)
                    sales.Add(oOrder.Employee.ID, summary2)
                  End If

                  If oPayment.Tip <> 0 Then
                    nTip += oPayment.Tip
                  End If
              End Select
            Next

            ' The rest-and-tip adjustment matches the overall payment section, so summed over
            ' employees, cash and credit match that section.
            If Not oOrder.RefundNote Then
              If nCredit <> 0 Then
                nCredit += nRest + nTip
              Else
                nCash += nRest + nTip
              End If
            End If

            If nCredit <> 0 Then
              If sales.TryGetValue(oOrder.Employee.ID, summary2) Then
                If summary2.TryGetValue(CashPayment.CashPaymentTypeEnum.Credit, summary) Then
                  summary.Add(nCredit)
                Else
                  summary = New List(Of Decimal)()
                  summary.Add(nCredit)
                  summary2.Add(CashPayment.CashPaymentTypeEnum.Credit, summary)
                End If
              Else
                summary = New List(Of Decimal)()
                summary.Add(nCredit)
                summary2 = New Dictionary(Of Integer, List(Of Decimal))()
                summary2.Add(CashPayment.CashPaymentTypeEnum.Credit, summary)
                sales.Add(oOrder.Employee.ID, summary2)
              End If
            End If

            If nCash <> 0 Then
              If sales.TryGetValue(oOrder.Employee.ID, summary2) Then
                If summary2.TryGetValue(CashPayment.CashPaymentTypeEnum.Cash, summary) Then
                  summary.Add(nCash)
                Else
                  summary = New List(Of Decimal)()
                  summary.Add(nCash)
                  summary2.Add(CashPayment.CashPaymentTypeEnum.Cash, summary)
                End If
              Else
                summary = New List(Of Decimal)()
                summary.Add(nCash)
                summary2 = New Dictionary(Of Integer, List(Of Decimal))()
                summary2.Add(CashPayment.CashPaymentTypeEnum.Cash, summary)
                sales.Add(oOrder.Employee.ID, summary2)
              End If
            End If
          Next

          ' The per-employee section prints an employee name line followed by one line per payment
          ' type.
          If mCurrentPrintSubItem = -1 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Betalingsmidler pr ansatt", fnt, Brushes.Black, 0, y)
            mCurrentPrintSubItem = 0
          End If
          If sales.Count > 0 Then
            y += fnt.Height
            Dim prev(sales.Keys.Count - 1) As Integer
            sales.Keys.CopyTo(prev, 0)
            Dim sTypeName As String
            For mCurrentPrintSubItem = mCurrentPrintSubItem To prev.Length - 1
              ' Reserves room for the whole employee block, the name plus one line per payment
              ' type, so an employee's figures are never split across pages.
              If y + (sales(prev(mCurrentPrintSubItem)).Count * fnt.GetHeight(e.Graphics)) + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              Dim oEmployee As New Employee(prev(mCurrentPrintSubItem))
              e.Graphics.DrawString(oEmployee.Name, fnt, Brushes.Black, 5, y)
              y += CInt(fnt.GetHeight(e.Graphics))
              ' Inside a block the types print in the order they were first met for that employee.
              ' This inner loop is not resumable, which is why the block is checked for room as a
              ' whole.
              For Each kvp As KeyValuePair(Of Integer, List(Of Decimal)) In sales(prev(mCurrentPrintSubItem))
                sTypeName = CashPayment.GetLocalizedName(kvp.Key, Nothing)
                e.Graphics.DrawString(sTypeName, fnt, Brushes.Black, New RectangleF(10, y, 100, fnt.Height))
                e.Graphics.DrawString(kvp.Value.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
                e.Graphics.DrawString(kvp.Value.Sum(Function(item As Decimal) item).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
                y += CInt(fnt.GetHeight(e.Graphics))
              Next
            Next
          Else
            e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
            y += CInt(fnt.GetHeight(e.Graphics))
          End If

        Case 6

          ' Collects every non-zero tip from every payment of every order, including cash and
          ' credit, so the count is the number of tipped payments.
          Dim lList As New List(Of Decimal)

          For Each oOrder In mSelviFen.Orders
            For Each OP In oOrder.CashPayments
              If OP.Tip <> 0 Then
                lList.Add(OP.Tip)
              End If
            Next
          Next

          y += 10

          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Tips", fnt, Brushes.Black, New RectangleF(0, y, 100, fnt.Height))
          e.Graphics.DrawString(lList.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(lList.Sum().ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 7

          ' A SortedList keyed by VAT percentage prints the rates in ascending order. Key -1 holds
          ' contribution-based lines so they come first, and key 0 collects the part of each
          ' amount outside the VAT base.
          Dim sales As New SortedList(Of Decimal, VatSpecification)()
          For Each oOrder As Order In mSelviFen.Orders
            For Each oLine As OrderLine In oOrder.OrderLines
              If oLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso oLine.Article.ID <> mSetup.GiftCardArticleID AndAlso oLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                ' The taxable base of a line depends on its net amount, cost and VAT base setting,
                ' as computed by GetVatBase.
                Dim nBase As Decimal = PostingGroup.GetVatBase(oLine.NetAmount, oLine.Cost, oLine.VatBase)

                ' All contribution-based lines share the single -1 entry whatever their rate. It
                ' is created with the first such line's percentage and marked NotDecuctable.
                If oLine.VatBase = VatBase.Contribution Then
                  If sales.ContainsKey(-1) Then
                    sales(-1).Base += nBase
                    sales(-1).Vat += oLine.VatAmount
                    sales(-1).Net += oLine.NetAmount
                  Else
                    sales(-1) = New VatSpecification(oLine.VatPercentage, nBase, oLine.VatAmount, VatTypeEnum.NotDecuctable, oLine.NetAmount)
                  End If
                Else
                  ' Lines with a zero base add nothing under their own rate, but their net amount
                  ' still reaches the 0 bucket below.
                  If nBase <> 0 Then
                    If sales.ContainsKey(oLine.VatPercentage) Then
                      sales.Item(oLine.VatPercentage).Base += nBase
                      sales.Item(oLine.VatPercentage).Vat += oLine.VatAmount
                      sales.Item(oLine.VatPercentage).Net += oLine.NetAmount
                    Else
                      sales.Item(oLine.VatPercentage) = New VatSpecification(oLine.VatPercentage, nBase, oLine.VatAmount, VatTypeEnum.Normal, oLine.NetAmount)
                    End If
                  End If

                  ' Any difference between net amount and base goes to the 0% entry, which has no
                  ' VAT. Example: net 100 with base 60 adds 40 to the 0% base and net.
                  If oLine.NetAmount <> nBase Then
                    If sales.ContainsKey(0) Then
                      sales.Item(0).Base += oLine.NetAmount - nBase
                      sales.Item(0).Net += oLine.NetAmount - nBase
                    Else
                      sales.Item(0) = New VatSpecification(0, oLine.NetAmount - nBase, 0, VatTypeEnum.Normal, oLine.NetAmount - nBase)
                    End If
                  End If
                End If
              End If
            Next

            ' The invoice fee is booked under its own VAT rate, with VAT computed here as fee ×
            ' rate / 100. For example, a fee of 50 at 25 gives 12.50.
            If oOrder.InvoiceFeeAmount <> 0 Then
              'faktura gebyr
              If sales.ContainsKey(oOrder.InvoiceFeeVat) Then
                sales.Item(oOrder.InvoiceFeeVat).Base += oOrder.InvoiceFeeAmount
                sales.Item(oOrder.InvoiceFeeVat).Vat += (oOrder.InvoiceFeeAmount * oOrder.InvoiceFeeVat / 100)
                sales.Item(oOrder.InvoiceFeeVat).Net += oOrder.InvoiceFeeAmount
              Else
                sales.Item(oOrder.InvoiceFeeVat) = New VatSpecification(oOrder.InvoiceFeeVat, oOrder.InvoiceFeeAmount, (oOrder.InvoiceFeeAmount * oOrder.InvoiceFeeVat / 100), VatTypeEnum.Normal, oOrder.InvoiceFeeAmount)
              End If
            End If
          Next

          If mCurrentPrintSubItem = -1 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Kontantsalg pr mva sats", fnt, Brushes.Black, 0, y)
            mCurrentPrintSubItem = 0
          End If

          If sales.Count > 0 Then
            y += fnt.Height

            ' Indexes the SortedList values by position. Since the keys are sorted, the same index
            ' refers to the same rate when a page resumes.
            For mCurrentPrintSubItem = mCurrentPrintSubItem To sales.Count - 1

              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If

              Dim vSpec As VatSpecification = sales.Values(mCurrentPrintSubItem)

              ' Normal rates print their percentage and VAT. The non-deductable entry prints a
              ' fixed label and zero VAT, with only its amount.
              If vSpec.VatType = VatTypeEnum.Normal Then
                e.Graphics.DrawString(vSpec.Percentage.ToString("0.#") & "% mva", fnt, Brushes.Black, New RectangleF(10, y, 100, fnt.Height))
                e.Graphics.DrawString(vSpec.Vat.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
                e.Graphics.DrawString(vSpec.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
              Else
                e.Graphics.DrawString("Ikke fradragsberettiget", fnt, Brushes.Black, New RectangleF(10, y, 100, fnt.Height))
                e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
                e.Graphics.DrawString(vSpec.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
              End If

              y += CInt(fnt.GetHeight(e.Graphics))
            Next
          Else
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
            y += CInt(fnt.GetHeight(e.Graphics))
          End If

        Case 8

          ' Opening float for the day, taken from the same Balance shown as "Veksel" in the cash
          ' block.
          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Inngående vekselkasse", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(mSelviFen.Balance.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 9

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Antall salgskvitteringer", fnt, Brushes.Black, 0, y)
          ' Counts only orders with a non-negative amount, so return receipts with a negative
          ' total are left out.
          e.Graphics.DrawString(mSelviFen.Orders.LongCount(Function(item As Order) item.Amount >= 0), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
          y += fnt.Height


        Case 10

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          ' Counts the drawer-opening log entries (opened by key) between the start of the
          ' period and the cash-up time, within this till group. Section 34 runs the same query to
          ' break the count down per employee.
          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.CashDrawerOpenedByKey}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)
          e.Graphics.DrawString("Åpning av kasseskuff", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 11

          ' Every log-based section uses the same period and group; only the log types and the
          ' extra filters differ.
          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.Action}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Kopikvitteringer", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(oLogs.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 12

          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.ForeignReceiptNo}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Foreløpig kvitt.", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(oLogs.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 13

          Dim lReturns As New List(Of Decimal)

          For Each oOrder In mSelviFen.Orders
            Dim nTotal As Decimal = 0

            For Each OL In oOrder.OrderLines
              If OL.Count < 0 AndAlso OL.Article.ID <> mSetup.PrePaymentArticleID Then
                nTotal += OL.Amount
              End If
            Next

            If nTotal <> 0 Then
              lReturns.Add(nTotal)
            End If
          Next

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Retur kvitt.", fnt, Brushes.Black, New RectangleF(0, y, 100, fnt.Height))
          e.Graphics.DrawString(lReturns.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(lReturns.Sum().ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 14

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If

          Dim lst As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.DiscountChanged}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)

          e.Graphics.DrawString("Rabatter", fnt, Brushes.Black, New RectangleF(0, y, 100, fnt.Height))
          e.Graphics.DrawString(lst.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          ' Sums discounts with DiscountChanged amounts as logged and the percent and amount
          ' discounts negated. For example, a 20 percent-discount entry and a 5 changed entry give
          ' -20 + 5 = -15.
          e.Graphics.DrawString(lst.Sum(Function(item As Log.LogItem) If(item.LogType = LogTypeEnum.DiscountChanged, item.Amount, -item.Amount)).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 15

          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.ArticleCancelUnSaved}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)
          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Avbrutte kontantsalg", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(oLogs.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 16

          'Linjekorreksjoner

          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.OrderLineDeleted, LogTypeEnum.RemovedUnsavedLine}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, , 0)
          ' The line-correction rows combine removed lines with count changes selected by the "<0"
          ' filter. The three lists are read with different trailing arguments and printed as
          ' separate rows.
          oLogs.AddRange(Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.CountReduced}, Nothing, String.Empty, 0, 0, "<0", mSelviFen.SelviFenGroup.ID, , 0))
          Dim oLogs2 As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.RemovedUnsavedLine}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, , -2)
          Dim oLogs3 As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.OrderLineDeleted}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID, OrderType.Cash)
          oLogs3.AddRange(Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.CountReduced}, Nothing, String.Empty, 0, 0, "<0", mSelviFen.SelviFenGroup.ID, OrderType.Cash))

          If mCurrentPrintSubItem = -1 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Linjekorreksjoner", fnt, Brushes.Black, 0, y)
            mCurrentPrintSubItem = 0
          End If

          If oLogs.Count > 0 OrElse oLogs2.Count > 0 OrElse oLogs3.Count > 0 Then
            y += fnt.Height
            ' Walks the three correction rows by sub-position. A row whose list is empty still
            ' uses up its index, so a resumed page never prints a row twice.
            While mCurrentPrintSubItem < 3
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              Select Case mCurrentPrintSubItem
                Case 0
                  If oLogs.Count > 0 Then

                    e.Graphics.DrawString("Feilslag", fnt, Brushes.Black, 10, y)
                    e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
                    e.Graphics.DrawString(oLogs.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
                    y += fnt.Height

                  End If
                Case 1
                  If oLogs2.Count > 0 Then
                    e.Graphics.DrawString("Parkert linje slettet", fnt, Brushes.Black, 10, y)
                    e.Graphics.DrawString(oLogs2.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
                    e.Graphics.DrawString(oLogs2.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
                    y += fnt.Height
                  End If
                Case 2

                  If oLogs3.Count > 0 Then
                    e.Graphics.DrawString("Parkert linje endret", fnt, Brushes.Black, 10, y)
                    e.Graphics.DrawString(oLogs3.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
                    e.Graphics.DrawString(oLogs3.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
                    y += fnt.Height
                  End If
              End Select
              ' Advancing after each row, printed or not, is what lets a page that runs out resume
              ' at the next unprinted row.
              mCurrentPrintSubItem += 1
            End While
          Else
            e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        Case 17

          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.PriceQuery}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)

          If mCurrentPrintSubItem = -1 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Prisundersøkelser", fnt, Brushes.Black, 0, y)
            mCurrentPrintSubItem = 0
          End If

          If oLogs.Count > 0 Then
            y += fnt.Height

            ' Groups price-lookup amounts by the log entry's reference id, giving one list per
            ' article looked up.
            Dim prevLogs As New Dictionary(Of Integer, List(Of Decimal))
            For Each oLog As Log.LogItem In oLogs
              Dim lPrices As List(Of Decimal)
              If prevLogs.TryGetValue(oLog.RefId, lPrices) Then
                lPrices.Add(oLog.Amount)
              Else
                lPrices = New List(Of Decimal)
                lPrices.Add(oLog.Amount)
                prevLogs.Add(oLog.RefId, lPrices)
              End If
            Next

            ' Merges the per-article lists by the article's main group. The printed count is the
            ' number of lookups in the group, not the number of articles.
            Dim prev As New Dictionary(Of Integer, List(Of Decimal))
            For Each kvp As KeyValuePair(Of Integer, List(Of Decimal)) In prevLogs
              Dim s As New Article(kvp.Key)
              Dim l As List(Of Decimal)
              If prev.TryGetValue(s.MainGroup.ID, l) Then
                l.AddRange(kvp.Value)
              Else
                l = New List(Of Decimal)(kvp.Value)
                prev.Add(s.MainGroup.ID, l)
              End If
            Next

            ' The keys are copied to an array so the resumed page can index the same main group.
            ' This depends on the dictionaries being rebuilt in the same order.
            Dim iPrev(prev.Keys.Count - 1) As Integer
            prev.Keys.CopyTo(iPrev, 0)

            For mCurrentPrintSubItem = mCurrentPrintSubItem To iPrev.Count - 1

              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If

              ' Main group id 0 is printed as "*Uten gruppe*" rather than loading a MainGroup for
              ' it.
              If iPrev(mCurrentPrintSubItem) = 0 Then
                e.Graphics.DrawString("*Uten gruppe*", fnt, Brushes.Black, 10, y)
              Else
                e.Graphics.DrawString(New MainGroup(iPrev(mCurrentPrintSubItem)).Name, fnt, Brushes.Black, 10, y)
              End If

              e.Graphics.DrawString(prev(iPrev(mCurrentPrintSubItem)).Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
              e.Graphics.DrawString(prev(iPrev(mCurrentPrintSubItem)).Sum.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
              y += fnt.Height
            Next
          Else
            e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        Case 18

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Andre korreksjoner", fnt, Brushes.Black, 0, y)

          ' This line always prints zero count and zero amount; nothing is read for it.
          e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 19
          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.ReprintCashReceipt}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)
          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Utleveringskvitteringer", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(oLogs.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 20
          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawString("Treningskvitteringer", fnt, Brushes.Black, 0, y)
          e.Graphics.DrawString(0, fnt, Brushes.Black, New RectangleF(width - x - 170, y, 70, fnt.Height), lFormatNoCut)
          e.Graphics.DrawString(0.ToString("n"), fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
          y += fnt.Height

        Case 21

          y += 10
          If y + fnt.GetHeight(e.Graphics) * 2 > height Then
            e.HasMorePages = True
            Return
          End If
          ' Grand totals are read as of this record's time for its group and shown as three
          ' centred columns, each a third of the width. That is why the room check above reserves
          ' two lines.
          Dim grandTotal As SignatureLog.GrandTotal = SignatureLog.GetGrandTotal(mSelviFen.SelviFenGroup.ID, mSelviFen.DateTime)
          e.Graphics.DrawString("Grand total salg", fnt, Brushes.Black, New RectangleF(0, y, (width - x) / 3, fnt.Height), lFormat)
          e.Graphics.DrawString("Grand total retur", fnt, Brushes.Black, New RectangleF((width - x) / 3, y, (width - x) / 3, fnt.Height), lFormat)
          e.Graphics.DrawString("Grand total netto", fnt, Brushes.Black, New RectangleF(width - (width - x) / 3, y, (width - x) / 3, fnt.Height), lFormat)
          y += fnt.Height
          e.Graphics.DrawString(grandTotal.Sales.ToString("n"), fnt, Brushes.Black, New RectangleF(0, y, (width - x) / 3, fnt.Height), lFormat)
          e.Graphics.DrawString(grandTotal.Credit.ToString("n"), fnt, Brushes.Black, New RectangleF((width - x) / 3, y, (width - x) / 3, fnt.Height), lFormat)
          e.Graphics.DrawString(grandTotal.Total.ToString("n"), fnt, Brushes.Black, New RectangleF(width - (width - x) / 3, y, (width - x) / 3, fnt.Height), lFormat)
          y += fnt.Height

        Case 22

          Dim boGrandTotalLeft As Boolean = False

        Case 23

          'Godkjente fakturaer
          Dim oLogs As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.InvoicePrinted}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)
          ' The whole section, heading included, is left out when no orders were invoiced. Its
          ' columns sit at fixed positions 110 and 180 rather than relative to the width.
          If oLogs.Count > 0 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Godkjente fakturaer", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(oLogs.Count, fnt, Brushes.Black, New RectangleF(110, y, 70, fnt.Height), lFormatNoCut)
            e.Graphics.DrawString(oLogs.Sum(Function(item As Log.LogItem) item.Amount).ToString("n"), fnt, Brushes.Black, New RectangleF(180, y, 70, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        Case 24

          ' Printed only when gift-card sales are non-zero. Those articles are excluded from the
          ' cash-sale figures above.
          If mSelviFen.GiftCardSales <> 0 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Salg gavekort", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(mSelviFen.GiftCardSales.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        Case 25

          'Forhåndsbetaling
          Dim nSales As Decimal = 0
          ' Sums the lines using the prepayment article, the same article excluded from the cash
          ' and VAT sections.
          For Each oOrder In mSelviFen.Orders
            For Each oLine In oOrder.OrderLines
              If oLine.Article.ID = mSetup.PrePaymentArticleID Then
                nSales += oLine.Amount
              End If
            Next
          Next

          If nSales <> 0 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Forhåndsbetaling", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(nSales.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        Case 26 'Faktura betaling

          ' Lists each invoice payment as customer and invoice number with its amount, resuming by
          ' index into Deposits.
          If mSelviFen.Deposits.Count > 0 Then

            If mCurrentPrintSubItem = -1 Then
              y += 10
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString("Betaling av faktura", New Font("Arial", 10), Brushes.Black, 0, y)
              y += fnt.Height
              mCurrentPrintSubItem = 0
            End If
            ' The heading and the first row are checked for room separately, so a page may end
            ' with the heading and carry the rows over.
            For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.Deposits.Count - 1
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If


              Dim oDep As Deposit = mSelviFen.Deposits(mCurrentPrintSubItem)

              e.Graphics.DrawString("K" & oDep.Customer.CustomerNo & ", F" & oDep.InvoiceNo, New Font("Arial", 10), Brushes.Black, New RectangleF(10, y, 150, fnt.Height))
              e.Graphics.DrawString(oDep.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(150, y, 130, fnt.Height), lFormatNoCut)
              y += fnt.Height
            Next
          End If

        Case 27 'Uttak og innskudd(-)

          If mSelviFen.CashWithDrawals.Count > 0 Then

            If mCurrentPrintSubItem = -1 Then
              y += 10
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString("Uttak og innskudd(-) i kasse", New Font("Arial", 10), Brushes.Black, 0, y)
              y += fnt.Height
              mCurrentPrintSubItem = 0
            End If
            For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.CashWithDrawals.Count - 1
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If

              Dim oTaking As CashWithdrawal = mSelviFen.CashWithDrawals(mCurrentPrintSubItem)

              e.Graphics.DrawString(oTaking.Employee.Name & ", " & oTaking.Description, New Font("Arial", 10), Brushes.Black, New RectangleF(10, y, 150, fnt.Height))
              e.Graphics.DrawString(oTaking.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(150, y, 130, fnt.Height), lFormatNoCut)
              y += fnt.Height
            Next

            ' A total line under a rule is added only when there is more than one withdrawal. It
            ' needs two lines plus the 2-unit rule gap, checked before anything is drawn.
            If mSelviFen.CashWithDrawals.Count > 1 Then
              'Totalt uttak
              If y + (fnt.GetHeight(e.Graphics) * 2) + 2 > height Then
                e.HasMorePages = True
                Return
              End If
              Dim totWithDrawals As Decimal
              For Each wd As CashWithdrawal In mSelviFen.CashWithDrawals
                totWithDrawals += wd.Amount
              Next
              e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)
              y += 2
              e.Graphics.DrawString("Totalt uttak", fnt, Brushes.Black, New RectangleF(10, y, 150, fnt.Height))
              e.Graphics.DrawString(totWithDrawals.ToString("n"), fnt, Brushes.Black, New RectangleF(150, y, 130, fnt.Height), lFormatNoCut)
              ' Two lines of space after the total separate it from the next section.
              y += fnt.Height * 2
            End If

          End If

        Case 28

          y += 10
          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If
          e.Graphics.DrawLine(System.Drawing.Pens.Black, x, y, width, y)
          y += 1
          ' Divides the statutory figures above from the extra information that follows.
          e.Graphics.DrawString("Ekstra informasjon", fntBold, Brushes.Black, 0, y)
          y += fntBold.Height
          mCurrentPrintSubItem = 0


        Case 29

          y += 10

          ' With calculated values the report shows only the computed bank turnover. Otherwise it
          ' shows the summed terminal lines with their breakdown, which section 32 prints for the
          ' calculated case.
          If mSelviFen.UseCalculatedValues Then
            If y + (fnt.GetHeight(e.Graphics) * 2) > height Then
              e.HasMorePages = True
              Return
            End If
            If mSelviFen.SalesBank <> 0 Then
              e.Graphics.DrawString("Beregnet omsetning bank", fnt, Brushes.Black, 0, y)
              e.Graphics.DrawString(mSelviFen.SalesBank.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
              y += fnt.Height
            End If
          Else
            If mSelviFen.SumLineAmounts <> 0 Then 'Summert bankomatbeløp
              ' Reserves the heading, every terminal line and one more line in one check, so the
              ' breakdown stays in one piece. Lines with a zero amount are later skipped even
              ' though room was kept for them.
              If y + (fnt.GetHeight(e.Graphics) * (mSelviFen.SelviFenLines.Count + 2)) > height Then
                e.HasMorePages = True
                Return
              End If

              e.Graphics.DrawString("Omsetning bank", fnt, Brushes.Black, 0, y)
              e.Graphics.DrawString(mSelviFen.SumLineAmounts.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
              y += fnt.Height

              For Each obj As SelviFenLine In mSelviFen.SelviFenLines
                If obj.Amount <> 0 Then
                  e.Graphics.DrawString(obj.Name, fnt, Brushes.Black, 10, y)
                  e.Graphics.DrawString(obj.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width - 80, fnt.Height), lFormatNoCut)
                  y += fnt.Height
                End If
              Next
              If mSelviFen.ExtraAmount <> 0 Then
                e.Graphics.DrawString("(Herav tips", fnt, Brushes.Black, 20, y)
                e.Graphics.DrawString(mSelviFen.ExtraAmount.ToString("n") & ")", fnt, Brushes.Black, New RectangleF(x, y, width - 90, fnt.Height), lFormatNoCut)
                y += fnt.Height
              End If
              ' Shows how far the terminal totals differ from the receipts. For example, 10,000.00
              ' from the terminals against 9,950.00 from receipts prints 50.00.
              If mSelviFen.SumLineAmounts <> mSelviFen.SalesBank Then
                e.Graphics.DrawString("(Diff kvitteringer", fnt, Brushes.Black, 20, y)
                e.Graphics.DrawString((mSelviFen.SumLineAmounts - mSelviFen.SalesBank).ToString("n") & ")", fnt, Brushes.Black, New RectangleF(x, y, width - 90, fnt.Height), lFormatNoCut)
                y += fnt.Height
              End If
            End If
          End If

          ' The top-up line is drawn in either mode and has no room check of its own.
          If mSelviFen.LoadEPurseCards <> 0 Then 'Herav påfylling kort
            e.Graphics.DrawString("(Herav påfylling", fnt, Brushes.Black, 10, y)
            e.Graphics.DrawString(mSelviFen.LoadEPurseCards.ToString("n") & ")", fnt, Brushes.Black, New RectangleF(x, y, width - 90, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        Case 30

          'Utskrevne tilgodelapper
          Dim nResult As Decimal
          ' For each refund-note order, adds its payments and subtracts its amount, so the result
          ' is the value not paid out. For example, an order of -150 with no payments gives 150.
          For Each oOrder As Order In mSelviFen.Orders
            If oOrder.RefundNote Then
              nResult -= oOrder.Amount
              For Each op As CashPayment In oOrder.CashPayments
                nResult += op.Amount
              Next
            End If
          Next

          If nResult <> 0 Then
            y += 10
            If y + fnt.GetHeight(e.Graphics) > height Then
              e.HasMorePages = True
              Return
            End If
            e.Graphics.DrawString("Utskrevne tilgodelapper", fnt, Brushes.Black, 0, y)
            e.Graphics.DrawString(nResult.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
            y += fnt.Height
          End If

        ' With a Boolean in the expression, True converts to -1, and 31 And -1 is 31. False
        ' converts to 0, making the case 0, which Case 0 above already catches first, so on an X
        ' report item 31 matches nothing and is skipped. Cases 32, 33 and 35 work the same way.
        Case 31 And mZReport 'utenlands valuta

          If mSelviFen.Currencies.Count > 0 Then

            If mCurrentPrintSubItem = -1 Then
              y += 10
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString("Betaling med valuta", New Font("Arial", 10), Brushes.Black, 0, y)
              y += fnt.Height
              mCurrentPrintSubItem = 0
            End If
            For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.Currencies.Count - 1
              Dim oCur As SelviFenCurrency = mSelviFen.Currencies(mCurrentPrintSubItem)

              ' A currency row needs one line, or two when the counted amount differs, so the
              ' extra "Opptalt" line is never split from its row.
              If y + fnt.GetHeight(e.Graphics) * (1 + If(oCur.CurrencyDifference <> 0, 1, 0)) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString(oCur.Currency.ISO, fnt, Brushes.Black, 0, y)
              e.Graphics.DrawString(oCur.CurrencyAmount.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width - 120, fnt.Height), lFormatNoCut)
              e.Graphics.DrawString(oCur.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
              y += fnt.Height
              ' When a difference was counted, the counted foreign amount and its local value
              ' follow on an indented line.
              If oCur.CurrencyDifference <> 0 Then
                e.Graphics.DrawString("  (Opptalt " & oCur.CountedCurrency.ToString("n") & " " & oCur.Currency.ISO & " = " & oCur.CountedAmount.ToString("n") & ")", fnt, Brushes.Black, 0, y)
                y += fnt.Height
              End If
            Next
          End If

        Case 32 And mZReport 'Summert bankomatbeløp

          ' Only for calculated-value Z reports with a positive terminal sum. This is where the
          ' terminal breakdown appears when section 29 showed the calculated figure instead.
          If mSelviFen.UseCalculatedValues AndAlso mSelviFen.SumLineAmounts > 0 Then
            If mCurrentPrintSubItem = -1 Then
              y += 10
              If y + (fnt.GetHeight(e.Graphics) * 2) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString("Tall fra bankterminal", fnt, Brushes.Black, 0, y)
              y += fnt.Height
              e.Graphics.DrawString("Omsetning bank", fnt, Brushes.Black, 0, y)
              e.Graphics.DrawString(mSelviFen.SumLineAmounts.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width, fnt.Height), lFormatNoCut)
              y += fnt.Height
              mCurrentPrintSubItem = 0
            End If

            ' Unlike the breakdown in section 29, this list resumes line by line and prints
            ' zero-amount lines too.
            For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.SelviFenLines.Count - 1
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              Dim oDTL As SelviFenLine = mSelviFen.SelviFenLines(mCurrentPrintSubItem)
              e.Graphics.DrawString(oDTL.Name, fnt, Brushes.Black, 10, y)
              e.Graphics.DrawString(oDTL.Amount.ToString("n"), fnt, Brushes.Black, New RectangleF(x, y, width - 80, fnt.Height), lFormatNoCut)
              y += fnt.Height
            Next
          End If

        Case 33 And mZReport 'Opptalte valører

          ' Printed only when the printing setup asks for cash counts and at least one
          ' denomination was counted.
          If mSetupPrinting.PrintCashCounts AndAlso mSelviFen.CashCounts.Count > 0 Then
            If mCurrentPrintSubItem = -1 Then
              y += 10
              If y + (fnt.GetHeight(e.Graphics) * 2) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString("Opptalte valører", fnt, Brushes.Black, 0, y)
              y += fnt.Height
              mCurrentPrintSubItem = 0
            End If

            ' Maps denomination values to display names. A value without a name is printed as the
            ' number itself.
            Dim denominations As Dictionary(Of Decimal, String) = RegionalInfo.Denominations

            For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.CashCounts.Count - 1
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              Dim oDTC As SelviFenCashCount = mSelviFen.CashCounts(mCurrentPrintSubItem)

              Dim strDenomination As String
              If denominations.ContainsKey(oDTC.Denomination) Then
                strDenomination = denominations(oDTC.Denomination)
              Else
                strDenomination = oDTC.Denomination
              End If

              e.Graphics.DrawString(oDTC.Count, New Font("Arial", 10), Brushes.Black, New RectangleF(10, y, 40, fnt.Height), lFormatNoCut)
              e.Graphics.DrawString(strDenomination, fnt, Brushes.Black, New RectangleF(60, y, 230, fnt.Height))
              y += fnt.Height
            Next

            ' Reserves two lines plus the 4-unit gap so the notes and coins summary stays together
            ' under its rule.
            If y + (fnt.GetHeight(e.Graphics) * 2) + 4 > height Then
              e.HasMorePages = True
              Return
            End If

            Dim nBillCount As Integer = 0
            Dim nBillTotal As Decimal = 0
            Dim nCoinCount As Integer = 0
            Dim nCoinTotal As Decimal = 0
            For Each oDTC As SelviFenCashCount In mSelviFen.CashCounts
              ' Anything above the largest coin counts as a note. Example with largest coin 20: 3
              ' × 200 gives 3 notes totalling 600, and 5 × 20 gives 5 coins totalling 100, because
              ' 20 is not greater than 20.
              If oDTC.Denomination > RegionalInfo.LargestCoin Then
                'Sedler
                nBillCount += oDTC.Count
                nBillTotal += oDTC.Count * oDTC.Denomination
              Else
                nCoinCount += oDTC.Count
                nCoinTotal += oDTC.Count * oDTC.Denomination
              End If
            Next

            e.Graphics.DrawLine(System.Drawing.Pens.Black, 0, y, width, y)
            y += 4
            If nBillCount > 0 Then
              e.Graphics.DrawString(nBillCount & " sedler, tilsammen " & nBillTotal.ToString("n"), New Font("Arial", 10), Brushes.Black, 10, y)
              y += fnt.Height
            End If

            If nCoinCount > 0 Then
              e.Graphics.DrawString(nCoinCount & " mynter, tilsammen " & nCoinTotal.ToString("n"), New Font("Arial", 10), Brushes.Black, 10, y)
              y += fnt.Height
            End If
          End If

        Case 34 'Åpning av kasseskuff

          ' Reads the same drawer-opening entries as section 10 and lists how many each employee
          ' made. The section is left out when there are none.
          Dim lst As List(Of Log.LogItem) = Log.ReadLog(dtLastSelviFen, mSelviFen.DateTime, {LogTypeEnum.CashDrawerOpenedByKey}, Nothing, String.Empty, 0, 0, String.Empty, mSelviFen.SelviFenGroup.ID)
          If lst.Count > 0 Then
            If mCurrentPrintSubItem = -1 Then
              y += 10
              If y + (fnt.GetHeight(e.Graphics) * 2) > height Then
                e.HasMorePages = True
                Return
              End If
              e.Graphics.DrawString("Åpning av kasseskuff", fnt, Brushes.Black, 0, y)
              y += fnt.Height

              If dtLastSelviFen.HasValue Then
                e.Graphics.DrawString(dtLastSelviFen.Value.ToString("d.M.yyyy kl. HH:mm") & " til " & mSelviFen.DateTime.ToString("d.M.yyyy kl. HH:mm"), New Font("Arial", 8), Brushes.Black, 0, y)
              Else
                e.Graphics.DrawString("Fram til " & mSelviFen.DateTime.ToString("d.M.yyyy kl. HH:mm"), New Font("Arial", 8), Brushes.Black, 0, y)
              End If

              y += fnt.Height
              mCurrentPrintSubItem = 0
            End If

            ' A SortedDictionary orders employees by id, so the array copied from it gives each
            ' employee the same index on a resumed page.
            Dim emp As New SortedDictionary(Of Integer, Integer)

            For Each oLogItem As Log.LogItem In lst
              If emp.ContainsKey(oLogItem.EmployeeId) Then
                emp.Item(oLogItem.EmployeeId) += 1
              Else
                emp.Add(oLogItem.EmployeeId, 1)
              End If
            Next

            Dim kvps(emp.Count - 1) As KeyValuePair(Of Integer, Integer)
            emp.CopyTo(kvps, 0)

            For mCurrentPrintSubItem = mCurrentPrintSubItem To emp.Count - 1
              If y + fnt.GetHeight(e.Graphics) > height Then
                e.HasMorePages = True
                Return
              End If
              Dim oKVP As KeyValuePair(Of Integer, Integer) = kvps(mCurrentPrintSubItem)
              Dim oEmp As New Employee(oKVP.Key)

              e.Graphics.DrawString(oEmp.Name, New Font("Arial", 10), Brushes.Black, New RectangleF(10, y, 100, fnt.Height))
              e.Graphics.DrawString(oKVP.Value, fnt, Brushes.Black, New RectangleF(width - x - 100, y, 100, fnt.Height), lFormatNoCut)
              y += fnt.Height
            Next
          End If

        ' Prints the free text from the printing setup. mCurrentPrintSubItem is the character
        ' offset already printed, so 0 means the start of the text.
        Case 35 And mZReport 'Utskriftstekst

          If mCurrentPrintSubItem = -1 Then
            mCurrentPrintSubItem = 0
          End If

          y += 10

          If y + fnt.GetHeight(e.Graphics) > height Then
            e.HasMorePages = True
            Return
          End If

          Dim nChars, nLines As Integer
          ' LineLimit makes MeasureString count only whole lines that fit, so nChars stops at a
          ' line boundary.
          Dim sf As New StringFormat(StringFormatFlags.LineLimit)
          ' One tab stop at the width of seven zeros lets tab-separated columns in the text line
          ' up.
          sf.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", fnt).Width})
          ' Measures the remaining text against the space left below y. nChars gives how many
          ' characters fit on this page.
          Dim sz As System.Drawing.SizeF = e.Graphics.MeasureString(mSetupPrinting.SelviFenText.Substring(mCurrentPrintSubItem), fnt, New SizeF(width - x, height - y), sf, nChars, nLines)

          e.Graphics.DrawString(mSetupPrinting.SelviFenText.Substring(mCurrentPrintSubItem), fnt, Brushes.Black, New RectangleF(x, y, width - x, sz.Height), lFormat)
          ' When only part of the text fits, the offset moves forward by the characters printed
          ' and the next page continues from there. When all of it fits, the loop ends because 36
          ' is past the last section.
          If nChars < mSetupPrinting.SelviFenText.Substring(mCurrentPrintSubItem).Length Then
            mCurrentPrintSubItem += nChars
            e.HasMorePages = True
            Return
          End If
      End Select

      ' Reached only when a section finished. Moving to the next section and resetting the
      ' sub-position to -1 makes that section print its heading first.
      mCurrentPrintItem += 1
      mCurrentPrintSubItem = -1
    End While
  End Sub
End Class
