' Draws a multi-page cash report, either a Z-report for a finished settlement or an X-report
' stamped with the current time, onto a narrow printout from the PrintPage event. Each page call
' optionally draws a header on the first page and then walks numbered sections, each rebuilding
' its totals from mSelviFen's orders, payments, deposits, withdrawals and counts, or from
' Log.ReadLog queries over the period ending at the settlement time. The fields mPageCount,
' mCurrentPrintItem and mCurrentPrintSubItem carry the position between calls, so a section that
' does not fit ends the call and resumes on the next page. Because the header is drawn only when
' mPageCount reaches 1, and the loop starts at whatever section mCurrentPrintItem holds, a new
' print job has to begin with mPageCount at 0, mCurrentPrintItem at 0 and mCurrentPrintSubItem at
' -1.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports PELLANOR

Partial Public Class PrintSelviFen

    ''' <summary>
    ''' PrintPage handler, called once per printed page. State carried between calls is held in
    ''' mPageCount, mCurrentPrintItem and mCurrentPrintSubItem. mCurrentPrintItem is the section
    ''' number, 0 to 35. mCurrentPrintSubItem is -1 before a section's heading is drawn, then the
    ''' index of the next row to draw. In section 35 it is instead a character offset into
    ''' SelviFenText. Each call resumes at the saved section and row and returns with HasMorePages
    ''' set when the next piece does not fit.
    ''' </summary>
    Private Sub Bong_PrintPage(sender As Object, e As PrintPageEventArgs)
        ' Incremented before anything is drawn, so the first call of a job sees 1 and draws the
        ' header block; every later call starts at the top of the page with the section saved in
        ' mCurrentPrintItem.
        mPageCount += 1
        ' Centered, non-wrapping format used for the header lines, the report title, the grand
        ' total columns and the free text at the end.
        Dim format As New StringFormat()
        format.Alignment = StringAlignment.Center
        format.FormatFlags = StringFormatFlags.NoWrap
        ' Right-aligned format for amounts and counts: each value is drawn into a rectangle whose
        ' right edge is the column edge, so numbers of different lengths line up on their last
        ' digit.
        Dim formatRight As New StringFormat()
        formatRight.Alignment = StringAlignment.Far
        formatRight.FormatFlags = 0
        ' The two fonts are created on every page call; all row heights and page-fit checks below
        ' are based on font10Regular's height.
        Dim font10Regular As New Font("Arial", 10, FontStyle.Regular)
        Dim font10Bold As New Font("Arial", 10, FontStyle.Bold)

        ' Running vertical position for the current page, starting at the top on every call. Each
        ' drawn row adds its height, and every page-fit check compares it with printAreaHeight.
        ' Because it is an Integer, each Single height added from GetHeight is rounded to a whole
        ' unit.
        Dim yPos As Integer = 0
        ' Amount columns and rules are placed relative to leftMargin, while many labels use a
        ' literal x of 0 or 10, so a nonzero value would move the columns and lines but leave
        ' those labels where they are.
        Dim leftMargin As Integer = 0

        Dim printAreaWidth As Integer = e.Graphics.VisibleClipBounds.Width
        Dim printAreaHeight As Integer = e.Graphics.VisibleClipBounds.Height

        ' Caps the layout width at 350 units so that the columns keep the same positions on wide
        ' paper. With a width of 350, the count column spans 180 to 250, because it starts 170
        ' from the right edge and is 70 wide. The amount column spans 250 to 350.
        If printAreaWidth > 350 Then printAreaWidth = 350
        ' The header is drawn only on the first page; later pages start directly with the section
        ' being resumed.
        If mPageCount = 1 Then
            Dim logo As Image = mSetup.Logo
            ' The logo is first scaled to a fixed height of 80 and its width is taken from the
            ' aspect ratio. For example, a 400×200 image becomes 160 wide. An image wider than 280
            ' at that height is set to 260 wide and its height is recomputed, so a 1000×100 image
            ' would be 800 wide, becomes 260, and gets a height of 26. Widths from 261 to 280 are
            ' kept as they are.
            Dim logoHeight As Integer = 80
            If logo IsNot Nothing Then
                Dim logoWidth As Integer = (logoHeight * logo.Width) / logo.Height
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = (logoWidth * logo.Height) / logo.Width
                End If
                ' Centers the logo within the printable width. With a width of 350 and a logo
                ' width of 160, the x position is 175 − 80 = 95.
                Dim xPos As Integer = ((printAreaWidth - leftMargin) / 2) - logoWidth / 2 + leftMargin
                e.Graphics.DrawImage(logo, New RectangleF(xPos, yPos, logoWidth, logoHeight))
                yPos += logoHeight
            End If

            e.Graphics.DrawString(mSetup.Name, font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), format)
            yPos += font10Regular.Height
            ' The second name line is printed only when Name2 is non-empty. Under VB string
            ' comparison a Nothing value also compares equal to String.Empty and is skipped.
            If mSetup.Name2 <> String.Empty Then
                e.Graphics.DrawString(mSetup.Name2, font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), format)
                yPos += font10Regular.Height
            End If
            ' The mailing address, zip code and city are joined into one centered line, so a long
            ' address is cut at the width by the NoWrap flag in format rather than wrapped.
            e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), format)
            yPos += font10Regular.Height

            e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), format)
            yPos += font10Regular.Height

            yPos += 10
            ' A Z-report title carries the cash specification number, followed by the posting date
            ' and the settlement time from mSelviFen. An X-report title is followed by the time of
            ' printing instead. The 15-point title font is created anew at each use, and its
            ' height is used to advance yPos.
            If mZReport Then
                e.Graphics.DrawString("Z-rapport " & mSelviFen.CashSpecificationNo, New Font("Arial", 15, FontStyle.Regular), Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, New Font("Arial", 15, FontStyle.Regular).Height), format)
                yPos += New Font("Arial", 15, FontStyle.Regular).Height
                yPos += 10
                e.Graphics.DrawString("Posteringsdato: " & mSelviFen.PostingDate.ToString("d"), font10Regular, Brushes.Black, 0, yPos)
                yPos += font10Regular.Height + 5
                e.Graphics.DrawString("Oppgjort: " & mSelviFen.DateTime.ToString("dd.MM.yy kl. HH.mm"), font10Regular, Brushes.Black, 0, yPos)
                yPos += font10Regular.Height
            Else
                e.Graphics.DrawString("X-rapport", New Font("Arial", 15, FontStyle.Regular), Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, New Font("Arial", 15, FontStyle.Regular).Height), format)
                yPos += New Font("Arial", 15, FontStyle.Regular).Height
                yPos += 10
                e.Graphics.DrawString(Now.ToString("d. MMM yyyy kl. HH.mm"), font10Regular, Brushes.Black, 0, yPos)
                yPos += font10Regular.Height
            End If

            ' The register line combines mSetup.LicenceNo with the group's ID and name, and is
            ' printed only for a group ID above zero.
            If mSelviFen.SelviFenGroup.ID > 0 Then
                yPos += 5
                e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mSelviFen.SelviFenGroup.ID & " (" & mSelviFen.SelviFenGroup.Name & ")", font10Regular, Brushes.Black, 0, yPos)
                yPos += font10Regular.Height
            End If

            yPos += 10
        End If
        ' Start of the period used by every Log.ReadLog query below: the previous settlement time,
        ' or failing that the first log date for this group, or failing that the current time. The
        ' settlement time mSelviFen.DateTime is the end of the period. This is recomputed on every
        ' page call.
        Dim lastDTDate As DateTime? = mSelviFen.GetLastSelviFenDateTime()
        If Not lastDTDate.HasValue Then lastDTDate = Log.GetFirstLogDate(mSelviFen.SelviFenGroup.ID)
        If Not lastDTDate.HasValue Then lastDTDate = Now
        ' Each pass draws one section and then advances. A section that runs out of room exits the
        ' Sub without advancing, so the next page re-enters the same Case with
        ' mCurrentPrintSubItem still pointing at the first undrawn row. Every aggregation inside a
        ' Case is rebuilt from mSelviFen on every page, so the rebuilt data must come out in the
        ' same order each time for the saved index to land on the same row.
        While mCurrentPrintItem <= 35
            Select Case mCurrentPrintItem
                ' Case 0 contains no Exit Sub, so it always completes during the first page call,
                ' directly under the header. The cash balance block and the signature line are
                ' drawn only for a Z-report. The closing rule and the bold heading below are drawn
                ' for both report types.
                Case 0 ' Z-rapport
                    If mZReport Then
                        e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                        yPos += 5
                        ' The opening balance line is left out when the balance is zero. The cash
                        ' in/out line below is always printed.
                        If mSelviFen.Balance <> 0 Then
                            e.Graphics.DrawString("Veksel", font10Regular, Brushes.Black, 0, yPos)
                            e.Graphics.DrawString(mSelviFen.Balance.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        End If
                        e.Graphics.DrawString("Inn/ut kontanter", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(mSelviFen.CorrectSalesCash.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                        If mSelviFen.ExtraAmountCash <> 0 Then
                            e.Graphics.DrawString("Herav kontanttips", font10Regular, Brushes.Black, 0, yPos)
                            ' The cash tip amount is right-aligned in a rectangle 90 units
                            ' narrower, so it ends 90 units left of the main amount column and
                            ' reads as a part of the cash figure above it.
                            e.Graphics.DrawString(mSelviFen.ExtraAmountCash.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 90, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        End If
                        e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                        yPos += 5
                        e.Graphics.DrawString("Kontantbeholdning", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(mSelviFen.CalculatedNewBalance.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        ' Advances by two line heights, leaving a blank line between the
                        ' calculated holding and the counted cash.
                        yPos += font10Regular.GetHeight(e.Graphics) * 2
                        e.Graphics.DrawString("Opptalte kontanter", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(mSelviFen.CountedCash.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                        e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                        yPos += 5
                        e.Graphics.DrawString("Diff i kasse", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(mSelviFen.Difference.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                        e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                        ' The comment is measured at 10 units less than the width and framed in a
                        ' box. The box height is the line height + 8 + the text height. This
                        ' matches the steps that follow: the small label is drawn at yPos+1, yPos
                        ' moves down by the line height + 4, the text is drawn from x=10, and yPos
                        ' moves down by the text height + 4. A whitespace-only comment draws no
                        ' box.
                        If Not String.IsNullOrWhiteSpace(mSelviFen.Comment) Then
                            Dim comSize As SizeF = e.Graphics.MeasureString(mSelviFen.Comment, font10Regular, printAreaWidth - 10)
                            e.Graphics.DrawRectangle(Pens.Black, leftMargin, yPos, printAreaWidth - leftMargin, font10Regular.GetHeight(e.Graphics) + 8 + comSize.Height)
                            e.Graphics.DrawString("Kommentar", New Font("Arial", 8), Brushes.Black, 0, yPos + 1)
                            yPos += font10Regular.GetHeight(e.Graphics) + 4
                            e.Graphics.DrawString(mSelviFen.Comment, font10Regular, Brushes.Black, New RectangleF(10, yPos, comSize.Width, comSize.Height))
                            yPos += comSize.Height + 4
                        End If
                        ' Leaves 40 units of blank space and then a rule, with the name of the
                        ' employee from mSelviFen.Employee printed under it.
                        yPos += 40
                        e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                        yPos += 2
                        e.Graphics.DrawString("Opptalt av " & mSelviFen.Employee.GetFullNameOrName, font10Regular, Brushes.Black, 0, yPos)
                        yPos += font10Regular.Height
                        yPos += 20
                    End If

                    e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                    yPos += 1
                    e.Graphics.DrawString("Lovpålagt informasjon fra dagens kvitteringer", font10Bold, Brushes.Black, 0, yPos)
                    yPos += font10Bold.GetHeight(e.Graphics)
                    yPos += 7
                ' Single-row sections add their gap and then check that one line fits before
                ' drawing. On a break nothing is drawn and mCurrentPrintItem is unchanged, so the
                ' whole row moves to the next page. The gap added to yPos before the break is
                ' lost, because yPos starts again from 0 on the next call.
                Case 2 ' Totalt kontantsalg
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Totalt kontantsalg", font10Regular, Brushes.Black, 0, yPos)
                    Dim totAmount As Decimal = 0
                    ' Sums the line amounts of every order, skipping lines whose article ID equals
                    ' any of the three article IDs configured in mSetup (PrePaymentArticleID,
                    ' GiftCardArticleID and CentralizedGiftCardId). The same filter is used in
                    ' Cases 3 and 7.
                    For Each ord In mSelviFen.Orders
                        For Each ordLine In ord.OrderLines
                            If ordLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso ordLine.Article.ID <> mSetup.GiftCardArticleID AndAlso ordLine.Article.ID <> mSetup.CentralizedGiftCardId Then totAmount += ordLine.Amount
                        Next
                    Next
                    e.Graphics.DrawString(totAmount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 3 ' Kontantsalg pr avdeling
                    ' Outer key is the posting group ID of the line's article; inner key is the
                    ' order ID. The count column is therefore the number of distinct orders that
                    ' touched the group, and the amount is the sum of their lines. For example,
                    ' order 5 with lines of 100 and 50 in group 3, and order 6 with one line of 20
                    ' in group 3, print as count 2 and amount 170.
                    Dim totAmountPerGroup As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
                    For Each ord In mSelviFen.Orders
                        For Each ordLine In ord.OrderLines
                            If ordLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso ordLine.Article.ID <> mSetup.GiftCardArticleID AndAlso ordLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                                Dim dict As Dictionary(Of Integer, Decimal)
                                If totAmountPerGroup.TryGetValue(ordLine.Article.PostingGroup.ID, dict) Then
                                    If dict.ContainsKey(ord.ID) Then
                                        dict(ord.ID) += ordLine.Amount
                                    Else
                                        dict.Add(ord.ID, ordLine.Amount)
                                    End If
                                Else
                                    dict = New Dictionary(Of Integer, Decimal)
                                    dict.Add(ord.ID, ordLine.Amount)
                                    totAmountPerGroup.Add(ordLine.Article.PostingGroup.ID, dict)
                                End If
                            End If
                        Next
                    Next
                    ' -1 means the section heading has not been drawn yet. Setting the field to 0
                    ' after drawing the heading keeps a page break among the rows from drawing the
                    ' heading a second time on the next page.
                    If mCurrentPrintSubItem = -1 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Kontantsalg pr hovedgruppe", font10Regular, Brushes.Black, 0, yPos)
                        mCurrentPrintSubItem = 0
                    End If
                    ' When there are no rows, the else branch draws 0 and 0.00 without advancing
                    ' yPos first, so the zeros sit on the same line as the heading. When there are
                    ' rows, yPos moves below the heading here. This also happens on a resumed
                    ' page, where it leaves one blank line at the top.
                    If totAmountPerGroup.Count > 0 Then
                        yPos += font10Regular.Height
                        ' The keys are copied into an array so that rows can be addressed by the
                        ' saved index. VB array bounds are upper bounds, so Count − 1 gives
                        ' exactly Count slots.
                        Dim groupKeys(totAmountPerGroup.Keys.Count - 1) As Integer
                        totAmountPerGroup.Keys.CopyTo(groupKeys, 0)
                        ' The field itself is the loop counter. After an Exit Sub it holds the
                        ' index of the first row that did not fit, which is where the next page
                        ' resumes. After a full pass it equals the array length and is reset to -1
                        ' when the section advances.
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To groupKeys.Length - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim dict As Dictionary(Of Integer, Decimal) = totAmountPerGroup(groupKeys(mCurrentPrintSubItem))
                            ' The group name is looked up by building a PostingGroup from its ID
                            ' for each printed row. The name rectangle is 100 units wide from
                            ' x=10, so a longer name is clipped at the rectangle.
                            e.Graphics.DrawString(New PostingGroup(groupKeys(mCurrentPrintSubItem)).Name, New Font("Arial", 10, FontStyle.Regular), Brushes.Black, New RectangleF(10, yPos, 100, font10Regular.Height))
                            ' DrawString receives the Integer count and converts it to text
                            ' implicitly, because it is not given a format string. Counts are
                            ' drawn into the column from width−170, 70 wide, and amounts into the
                            ' last 100 units.
                            e.Graphics.DrawString(dict.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                            e.Graphics.DrawString(dict.Sum(Function(item) item.Value).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                            yPos += font10Regular.GetHeight(e.Graphics)
                        Next

                    Else
                        e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                        yPos += font10Regular.GetHeight(e.Graphics)
                    End If
                Case 4 ' Betalingsmidler
                    Dim paymentTypeTotals As New Dictionary(Of Integer, List(Of Decimal))
                    For Each ord In mSelviFen.Orders
                        ' Per order, cashAmount starts at the order total and each payment is
                        ' subtracted from it, leaving whatever the listed payments do not cover.
                        ' Payments of type -7 and -1 are only accumulated per order here. Every
                        ' other type adds one entry per payment to its own list, and its tip is
                        ' added to totalTip.
                        Dim cashAmount As Decimal = ord.Amount, totalCashCardAmount As Decimal = 0, totalCardAmount As Decimal = 0, totalTip As Decimal = 0
                        For Each cpmnt In ord.CashPayments
                            cashAmount -= cpmnt.Amount
                            Select Case cpmnt.CashPaymentType
                                Case -7
                                    totalCardAmount += cpmnt.Amount
                                Case -1
                                    totalCashCardAmount += cpmnt.Amount
                                Case Else
                                    Dim PaymTypAmts As List(Of Decimal)
                                    If paymentTypeTotals.TryGetValue(cpmnt.CashPaymentType, PaymTypAmts) Then
                                        PaymTypAmts.Add(cpmnt.Amount)
                                    Else
                                        PaymTypAmts = New List(Of Decimal)
                                        PaymTypAmts.Add(cpmnt.Amount)
                                        paymentTypeTotals.Add(cpmnt.CashPaymentType, PaymTypAmts)
                                    End If

                                    If cpmnt.Tip <> 0 Then totalTip += cpmnt.Tip
                            End Select
                        Next

                        ' For orders that are not refund notes, the uncovered remainder plus the
                        ' tips is added to the type -7 total if the order had any type -7 payment,
                        ' and to the type -1 total otherwise. For example, an order of 300 paid
                        ' with 200 as type -7 and 100 as type 4 with a tip of 10 leaves a
                        ' remainder of 0, so type -7 gets 210 and type 4 gets 100.
                        If Not ord.RefundNote Then
                            If totalCardAmount <> 0 Then
                                totalCardAmount += cashAmount + totalTip
                            Else
                                totalCashCardAmount += cashAmount + totalTip
                            End If
                        End If

                        ' Types -7 and -1 receive at most one combined entry per order, so their
                        ' count column counts orders, while every other type counts individual
                        ' payments. A combined total of zero adds no entry.
                        If totalCardAmount <> 0 Then
                            Dim PaymTypAmts As List(Of Decimal)
                            If paymentTypeTotals.TryGetValue(-7, PaymTypAmts) Then
                                PaymTypAmts.Add(totalCardAmount)
                            Else
                                PaymTypAmts = New List(Of Decimal)
                                PaymTypAmts.Add(totalCardAmount)
                                paymentTypeTotals.Add(-7, PaymTypAmts)
                            End If
                        End If
                        If totalCashCardAmount <> 0 Then
                            Dim PaymTypAmts As List(Of Decimal)
                            If paymentTypeTotals.TryGetValue(-1, PaymTypAmts) Then
                                PaymTypAmts.Add(totalCashCardAmount)
                            Else
                                PaymTypAmts = New List(Of Decimal)
                                PaymTypAmts.Add(totalCashCardAmount)
                                paymentTypeTotals.Add(-1, PaymTypAmts)
                            End If
                        End If
                    Next
                    If mCurrentPrintSubItem = -1 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Betalingsmidler", font10Regular, Brushes.Black, 0, yPos)
                        mCurrentPrintSubItem = 0
                    End If
                    ' Payment types are printed in the order the dictionary's keys come back after
                    ' being rebuilt from the same orders on every page. The zero row in the else
                    ' branch lands on the heading line as in Case 3.
                    If paymentTypeTotals.Count > 0 Then
                        yPos += font10Regular.Height
                        Dim groupKeys(paymentTypeTotals.Keys.Count - 1) As Integer
                        paymentTypeTotals.Keys.CopyTo(groupKeys, 0)
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To groupKeys.Length - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim displayName As String = Nothing
                            Dim PaymTypAmts As List(Of Decimal) = paymentTypeTotals(groupKeys(mCurrentPrintSubItem))
                            ' Positive keys are card IDs whose name comes from an ITUCard built
                            ' from the ID. Zero and negative keys are turned into a name through
                            ' the type converter of PaymentTypeEnum.
                            If groupKeys(mCurrentPrintSubItem) > 0 Then
                                displayName = New ITUCard(groupKeys(mCurrentPrintSubItem), True).Name
                            Else
                                displayName = TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(groupKeys(mCurrentPrintSubItem))
                            End If
                            e.Graphics.DrawString(displayName, font10Regular, Brushes.Black, New RectangleF(10, yPos, 100, font10Regular.Height))
                            e.Graphics.DrawString(PaymTypAmts.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                            e.Graphics.DrawString(PaymTypAmts.Sum.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                            yPos += font10Regular.GetHeight(e.Graphics)
                        Next

                    Else
                        e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                        yPos += font10Regular.GetHeight(e.Graphics)
                    End If
                Case 5 ' Betalingsmidler pr ansatt
                    ' Same calculation as Case 4, but the lists are grouped first by the order's
                    ' employee ID and then by payment type, so each employee gets their own
                    ' per-type counts and sums. The -7 and -1 combined entries are also added once
                    ' per order, under the order's employee.
                    Dim employeePaymentTypeTotals As New Dictionary(Of Integer, Dictionary(Of Integer, List(Of Decimal)))
                    For Each ord In mSelviFen.Orders
                        Dim cashAmount As Decimal = ord.Amount, totalCashCardAmount As Decimal = 0, totalCardAmount As Decimal = 0, totalTip As Decimal = 0
                        For Each cpmnt In ord.CashPayments
                            cashAmount -= cpmnt.Amount
                            Select Case cpmnt.CashPaymentType
                                Case -7
                                    totalCardAmount += cpmnt.Amount
                                Case -1
                                    totalCashCardAmount += cpmnt.Amount
                                Case Else
                                    Dim PaymTypAmts As List(Of Decimal)
                                    Dim dictPaymTypAmts As Dictionary(Of Integer, List(Of Decimal))
                                    If employeePaymentTypeTotals.TryGetValue(ord.Employee.ID, dictPaymTypAmts) Then
                                        If dictPaymTypAmts.TryGetValue(cpmnt.CashPaymentType, PaymTypAmts) Then
                                            PaymTypAmts.Add(cpmnt.Amount)
                                        Else
                                            PaymTypAmts = New List(Of Decimal)
                                            PaymTypAmts.Add(cpmnt.Amount)
                                            dictPaymTypAmts.Add(cpmnt.CashPaymentType, PaymTypAmts)
                                        End If
                                    Else
                                        PaymTypAmts = New List(Of Decimal)
                                        PaymTypAmts.Add(cpmnt.Amount)
                                        dictPaymTypAmts = New Dictionary(Of Integer, List(Of Decimal))
                                        dictPaymTypAmts.Add(cpmnt.CashPaymentType, PaymTypAmts)
                                        employeePaymentTypeTotals.Add(ord.Employee.ID, dictPaymTypAmts)
                                    End If
                                    If cpmnt.Tip <> 0 Then totalTip += cpmnt.Tip
                            End Select
                        Next
                        If Not ord.RefundNote Then
                            If totalCardAmount <> 0 Then
                                totalCardAmount += cashAmount + totalTip
                            Else
                                totalCashCardAmount += cashAmount + totalTip
                            End If
                        End If

                        If totalCardAmount <> 0 Then
                            Dim PaymTypAmts As List(Of Decimal)
                            Dim dictPaymTypAmts As Dictionary(Of Integer, List(Of Decimal))
                            If employeePaymentTypeTotals.TryGetValue(ord.Employee.ID, dictPaymTypAmts) Then
                                If dictPaymTypAmts.TryGetValue(-7, PaymTypAmts) Then
                                    PaymTypAmts.Add(totalCardAmount)
                                Else
                                    PaymTypAmts = New List(Of Decimal)
                                    PaymTypAmts.Add(totalCardAmount)
                                    dictPaymTypAmts.Add(-7, PaymTypAmts)
                                End If
                            Else
                                PaymTypAmts = New List(Of Decimal)
                                PaymTypAmts.Add(totalCardAmount)
                                dictPaymTypAmts = New Dictionary(Of Integer, List(Of Decimal))
                                dictPaymTypAmts.Add(-7, PaymTypAmts)
                                employeePaymentTypeTotals.Add(ord.Employee.ID, dictPaymTypAmts)
                            End If
                        End If
                        If totalCashCardAmount <> 0 Then
                            Dim PaymTypAmts As List(Of Decimal)
                            Dim dictPaymTypAmts As Dictionary(Of Integer, List(Of Decimal))
                            If employeePaymentTypeTotals.TryGetValue(ord.Employee.ID, dictPaymTypAmts) Then
                                If dictPaymTypAmts.TryGetValue(-1, PaymTypAmts) Then
                                    PaymTypAmts.Add(totalCashCardAmount)
                                Else
                                    PaymTypAmts = New List(Of Decimal)
                                    PaymTypAmts.Add(totalCashCardAmount)
                                    dictPaymTypAmts.Add(-1, PaymTypAmts)
                                End If
                            Else
                                PaymTypAmts = New List(Of Decimal)
                                PaymTypAmts.Add(totalCashCardAmount)
                                dictPaymTypAmts = New Dictionary(Of Integer, List(Of Decimal))
                                dictPaymTypAmts.Add(-1, PaymTypAmts)
                                employeePaymentTypeTotals.Add(ord.Employee.ID, dictPaymTypAmts)
                            End If
                        End If
                    Next
                    If mCurrentPrintSubItem = -1 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Betalingsmidler pr ansatt", font10Regular, Brushes.Black, 0, yPos)
                        mCurrentPrintSubItem = 0
                    End If
                    If employeePaymentTypeTotals.Count > 0 Then
                        yPos += font10Regular.Height
                        Dim groupKeys(employeePaymentTypeTotals.Keys.Count - 1) As Integer
                        employeePaymentTypeTotals.Keys.CopyTo(groupKeys, 0)
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To groupKeys.Length - 1
                            ' The fit check reserves the employee's name line plus one line for
                            ' each of their payment types, so an employee's whole block moves to
                            ' the next page together. For example, an employee with three payment
                            ' types needs four lines. Rows inside a block are not tracked, so a
                            ' resumed page always restarts at the employee's name.
                            If yPos + (employeePaymentTypeTotals(groupKeys(mCurrentPrintSubItem)).Count * font10Regular.GetHeight(e.Graphics)) + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString(New Employee(groupKeys(mCurrentPrintSubItem)).Name, font10Regular, Brushes.Black, 5, yPos)
                            yPos += font10Regular.GetHeight(e.Graphics)
                            ' Inner rows follow the enumeration order of the employee's payment
                            ' type dictionary and use the same naming rule as Case 4. The name
                            ' line is drawn at x=5 and the type rows at x=10.
                            For Each dictItem In employeePaymentTypeTotals(groupKeys(mCurrentPrintSubItem))
                                Dim displayName As String = Nothing
                                If dictItem.Key > 0 Then
                                    displayName = New ITUCard(dictItem.Key, True).Name
                                Else
                                    displayName = TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(dictItem.Key)
                                End If
                                e.Graphics.DrawString(displayName, font10Regular, Brushes.Black, New RectangleF(10, yPos, 100, font10Regular.Height))
                                e.Graphics.DrawString(dictItem.Value.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                                e.Graphics.DrawString(dictItem.Value.Sum.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                                yPos += font10Regular.GetHeight(e.Graphics)
                            Next
                        Next

                    Else
                        e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                        yPos += font10Regular.GetHeight(e.Graphics)
                    End If
                Case 6 ' Tips
                    ' Every nonzero tip on any payment becomes one entry, so the count is the
                    ' number of tipped payments. Unlike the totalTip tally in Cases 4 and 5, tips
                    ' on type -7 and -1 payments are included here.
                    Dim tips As New List(Of Decimal)
                    For Each ord In mSelviFen.Orders
                        For Each cpmnt In ord.CashPayments
                            If cpmnt.Tip <> 0 Then tips.Add(cpmnt.Tip)
                        Next
                    Next
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Tips", font10Regular, Brushes.Black, New RectangleF(0, yPos, 100, font10Regular.Height))
                    e.Graphics.DrawString(tips.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString(tips.Sum.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 7 ' Kontantsalg pr mva sats
                    ' A SortedList keyed by rate keeps the rows in ascending order of key, and
                    ' printing reads Values by index, so the saved row index resumes at the same
                    ' rate on each rebuilt page. Key -1 collects Contribution-based lines and
                    ' therefore prints first. Key 0 collects the part of each line's net amount
                    ' that is outside the VAT base.
                    Dim totAmountPerVat As New SortedList(Of Decimal, VatSpecification)
                    For Each ord In mSelviFen.Orders
                        For Each ordLine In ord.OrderLines
                            If ordLine.Article.ID <> mSetup.PrePaymentArticleID AndAlso ordLine.Article.ID <> mSetup.GiftCardArticleID AndAlso ordLine.Article.ID <> mSetup.CentralizedGiftCardId Then
                                Dim vatBaseAmount As Decimal = PostingGroup.GetVatBase(ordLine.NetAmount, ordLine.Cost, ordLine.VatBase)

                                ' Every Contribution line goes into the single -1 entry, which is
                                ' marked NotDecuctable. The entry takes its percentage from the
                                ' first such line, and later lines add to its base, VAT and net.
                                If ordLine.VatBase = VatBase.Contribution Then
                                    If totAmountPerVat.ContainsKey(-1) Then
                                        totAmountPerVat(-1).Base += vatBaseAmount
                                        totAmountPerVat(-1).Vat += ordLine.VatAmount
                                        totAmountPerVat(-1).Net += ordLine.NetAmount
                                    Else
                                        totAmountPerVat(-1) = New VatSpecification(ordLine.VatPercentage, vatBaseAmount, ordLine.VatAmount, VatTypeEnum.NotDecuctable, ordLine.NetAmount)
                                    End If
                                Else
                                    ' For other lines, the VAT base is added under the line's own
                                    ' rate, and the rest of the net amount goes under key 0 with
                                    ' no VAT. For example, a line with a net amount of 100 and a
                                    ' base of 80 at 25 adds a base of 80 under key 25 and 20 under
                                    ' key 0. A line with a zero base adds only to key 0.
                                    If vatBaseAmount <> 0 Then
                                        If totAmountPerVat.ContainsKey(ordLine.VatPercentage) Then
                                            totAmountPerVat(ordLine.VatPercentage).Base += vatBaseAmount
                                            totAmountPerVat(ordLine.VatPercentage).Vat += ordLine.VatAmount
                                            totAmountPerVat(ordLine.VatPercentage).Net += ordLine.NetAmount
                                        Else
                                            totAmountPerVat(ordLine.VatPercentage) = New VatSpecification(ordLine.VatPercentage, vatBaseAmount, ordLine.VatAmount, VatTypeEnum.Normal, ordLine.NetAmount)
                                        End If
                                    End If
                                    If (ordLine.NetAmount <> vatBaseAmount) Then
                                        If totAmountPerVat.ContainsKey(0) Then
                                            totAmountPerVat(0).Base += (ordLine.NetAmount - vatBaseAmount)
                                            totAmountPerVat(0).Net += (ordLine.NetAmount - vatBaseAmount)
                                        Else
                                            totAmountPerVat(0) = New VatSpecification(0, (ordLine.NetAmount - vatBaseAmount), 0, VatTypeEnum.Normal, (ordLine.NetAmount - vatBaseAmount))
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' An order's invoice fee is added under its own rate, with the VAT
                        ' computed as the fee × rate / 100. For example, a fee of 50 at 25 adds
                        ' 12.50 VAT. The fee shares an entry with order lines at the same rate.
                        If ord.InvoiceFeeAmount <> 0 Then
                            If totAmountPerVat.ContainsKey(ord.InvoiceFeeVat) Then
                                totAmountPerVat(ord.InvoiceFeeVat).Base += ord.InvoiceFeeAmount
                                totAmountPerVat(ord.InvoiceFeeVat).Vat += (ord.InvoiceFeeAmount * ord.InvoiceFeeVat) / 100
                                totAmountPerVat(ord.InvoiceFeeVat).Net += ord.InvoiceFeeAmount
                            Else
                                totAmountPerVat(ord.InvoiceFeeVat) = New VatSpecification(ord.InvoiceFeeVat, ord.InvoiceFeeAmount, (ord.InvoiceFeeAmount * ord.InvoiceFeeVat) / 100, VatTypeEnum.Normal, ord.InvoiceFeeAmount)
                            End If
                        End If

                    Next
                    If mCurrentPrintSubItem = -1 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Kontantsalg pr mva sats", font10Regular, Brushes.Black, 0, yPos)
                        mCurrentPrintSubItem = 0
                    End If
                    If totAmountPerVat.Count > 0 Then
                        yPos += font10Regular.Height
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To totAmountPerVat.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim vatSpec As VatSpecification = totAmountPerVat.Values(mCurrentPrintSubItem)
                            ' Normal rows show the rate with at most one decimal, so 25 prints as
                            ' "25" and 12.5 prints with one decimal, followed by the VAT and the
                            ' entry's Amount. The non-deductable row shows 0 in the VAT column.
                            If vatSpec.VatType = VatTypeEnum.Normal Then
                                e.Graphics.DrawString(vatSpec.Percentage.ToString("0.#") & "% mva", font10Regular, Brushes.Black, New RectangleF(10, yPos, 100, font10Regular.Height))
                                e.Graphics.DrawString(vatSpec.Vat.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                                e.Graphics.DrawString(vatSpec.Amount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                            Else
                                e.Graphics.DrawString("Ikke fradragsberettiget", font10Regular, Brushes.Black, New RectangleF(10, yPos, 100, font10Regular.Height))
                                e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                                e.Graphics.DrawString((vatSpec.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                            End If
                            yPos += font10Regular.GetHeight(e.Graphics)
                        Next

                    Else
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                        yPos += font10Regular.GetHeight(e.Graphics)
                    End If
                Case 8 ' Inngående vekselkasse
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Inngående vekselkasse", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(mSelviFen.Balance.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 9 ' Antall salgskvitteringer
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Antall salgskvitteringer", font10Regular, Brushes.Black, 0, yPos)
                    ' Counts the orders whose amount is zero or more, so orders with a negative
                    ' total are left out of this count. The Long result is converted to text by
                    ' DrawString.
                    e.Graphics.DrawString(mSelviFen.Orders.LongCount(Function(item) item.Amount >= 0), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 10 ' Åpning av kasseskuff
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    ' Queries the log for the given type codes between lastDTDate and the
                    ' settlement time for this group. Only the number of entries is printed. Case
                    ' 34 runs the same query and breaks it down by employee.
                    Dim openBoxLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {2, 20}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    e.Graphics.DrawString("Åpning av kasseskuff", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(openBoxLogs.Count, font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 11 ' Kopikvitteringer
                    ' The query runs before the page-fit check, so on a page break it is repeated
                    ' on the next call. The row shows the number of matching log entries and the
                    ' sum of their amounts.
                    Dim copyLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {14}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Kopikvitteringer", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(copyLogs.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString(copyLogs.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 12 ' Forhåndsbetaling

                    Dim prePaymentLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {6}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Foreløpig kvitt.", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(prePaymentLogs.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString(prePaymentLogs.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 13 ' Returkvitteringer
                    ' For each order, the amounts of lines with a negative count are added up,
                    ' skipping the prepayment article. Each order with a nonzero result adds one
                    ' entry, so the count is the number of orders containing such lines, not the
                    ' number of lines.
                    Dim linj As New List(Of Decimal)
                    For Each ord In mSelviFen.Orders
                        Dim tLin As Decimal = 0
                        For Each ordLine In ord.OrderLines
                            If ordLine.Count < 0 AndAlso ordLine.Article.ID <> mSetup.PrePaymentArticleID Then tLin += ordLine.Amount
                        Next
                        If tLin <> 0 Then linj.Add(tLin)
                    Next
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Retur kvitt.", font10Regular, Brushes.Black, New RectangleF(0, yPos, 100, font10Regular.Height))
                    e.Graphics.DrawString(linj.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString(linj.Sum.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 14 ' Rabatter
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    Dim discountLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {36, 32, 31}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    e.Graphics.DrawString("Rabatter", font10Regular, Brushes.Black, New RectangleF(0, yPos, 100, font10Regular.Height))
                    e.Graphics.DrawString(discountLogs.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    ' Entries of type DiscountChanged add their amount to the sum, and entries of
                    ' every other type in the query subtract it.
                    e.Graphics.DrawString(discountLogs.Sum(Function(item) If(item.LogType = LogTypeEnum.DiscountChanged, item.Amount, -item.Amount)).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 15 ' Avbrutte salg
                    Dim cancelledOrderLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {0}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Avbrutte kontantsalg", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(cancelledOrderLogs.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString(cancelledOrderLogs.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height

                Case 16 ' Linjekorreksjoner
                    ' The first list joins two queries, and the second query passes "<0" in the
                    ' same argument position. The other two lists use different values in the
                    ' argument after the order type, and the third list is limited to
                    ' OrderType.Cash. Each list feeds one sub-row below.
                    Dim lineCorrectionsLog As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {28, 1}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), 0, Nothing, Nothing)
                    lineCorrectionsLog.AddRange(Log.ReadLog(lastDTDate, mSelviFen.DateTime, {11}, 0, String.Empty, 0, 0, "<0", New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), 0, Nothing, Nothing))
                    Dim correctDeletedLog As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {1}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -2, Nothing, Nothing)
                    Dim correctChanged2Log As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {28}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), OrderType.Cash, -1, Nothing, Nothing)
                    correctChanged2Log.AddRange(Log.ReadLog(lastDTDate, mSelviFen.DateTime, {11}, 0, String.Empty, 0, 0, "<0", New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), OrderType.Cash, -1, Nothing, Nothing))
                    If mCurrentPrintSubItem = -1 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Linjekorreksjoner", font10Regular, Brushes.Black, 0, yPos)
                        mCurrentPrintSubItem = 0
                    End If
                    If lineCorrectionsLog.Count > 0 OrElse correctDeletedLog.Count > 0 OrElse correctChanged2Log.Count > 0 Then
                        yPos += font10Regular.Height
                        ' Here mCurrentPrintSubItem counts the three fixed sub-rows 0, 1 and 2
                        ' instead of indexing a list. The fit check runs for each index, even one
                        ' whose list is empty and draws nothing. The index is increased only after
                        ' its row is drawn, so a page break resumes at the sub-row that did not
                        ' fit.
                        While mCurrentPrintSubItem < 3
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Select Case mCurrentPrintSubItem
                                Case 0
                                    If lineCorrectionsLog.Count > 0 Then
                                        e.Graphics.DrawString("Feilslag", font10Regular, Brushes.Black, 10, yPos)
                                        e.Graphics.DrawString(lineCorrectionsLog.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                                        e.Graphics.DrawString(lineCorrectionsLog.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                                        yPos += font10Regular.Height
                                    End If
                                Case 1
                                    If correctDeletedLog.Count > 0 Then
                                        e.Graphics.DrawString("Parkert linje slettet", font10Regular, Brushes.Black, 10, yPos)
                                        e.Graphics.DrawString(correctDeletedLog.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                                        e.Graphics.DrawString(correctDeletedLog.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                                        yPos += font10Regular.Height
                                    End If
                                Case 2
                                    If correctChanged2Log.Count > 0 Then
                                        e.Graphics.DrawString("Parkert linje endret", font10Regular, Brushes.Black, 10, yPos)
                                        e.Graphics.DrawString(correctChanged2Log.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                                        e.Graphics.DrawString(correctChanged2Log.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                                        yPos += font10Regular.Height
                                    End If
                            End Select
                            mCurrentPrintSubItem += 1
                        End While

                    Else
                        e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 17 ' Prisundersøkelser
                    Dim controlPricelLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {25}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    If mCurrentPrintSubItem = -1 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Prisundersøkelser", font10Regular, Brushes.Black, 0, yPos)
                        mCurrentPrintSubItem = 0
                    End If
                    If controlPricelLogs.Count > 0 Then
                        yPos += font10Regular.Height
                        ' Log entries are grouped first by RefId and then by the MainGroup of the
                        ' Article built from each RefId. The count column is therefore the number
                        ' of log entries per main group, not the number of articles. Both
                        ' dictionaries are filled in the order of the ReadLog result, which fixes
                        ' the key order used by the saved row index.
                        Dim logDict As New Dictionary(Of Integer, List(Of Decimal))
                        For Each logItem In controlPricelLogs
                            Dim amounts As List(Of Decimal)
                            If logDict.TryGetValue(logItem.RefId, amounts) Then
                                amounts.Add(logItem.Amount)
                            Else
                                amounts = New List(Of Decimal)
                                amounts.Add(logItem.Amount)
                                logDict.Add(logItem.RefId, amounts)
                            End If
                        Next
                        Dim mainGroupDict As New Dictionary(Of Integer, List(Of Decimal))
                        For Each logElement In logDict
                            Dim article As New Article(logElement.Key)
                            Dim amounts As List(Of Decimal)
                            If mainGroupDict.TryGetValue(article.MainGroup.ID, amounts) Then
                                amounts.AddRange(logElement.Value)
                            Else
                                amounts = New List(Of Decimal)(logElement.Value)
                                mainGroupDict.Add(article.MainGroup.ID, amounts)
                            End If

                        Next

                        Dim mainGroupKeys(mainGroupDict.Keys.Count - 1) As Integer
                        mainGroupDict.Keys.CopyTo(mainGroupKeys, 0)

                        For mCurrentPrintSubItem = mCurrentPrintSubItem To mainGroupKeys.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            ' A main group ID of 0 is printed with a fixed placeholder label
                            ' instead of a MainGroup name.
                            If mainGroupKeys(mCurrentPrintSubItem) = 0 Then
                                e.Graphics.DrawString("*Uten gruppe*", font10Regular, Brushes.Black, 10, yPos)
                            Else
                                e.Graphics.DrawString(New MainGroup(mainGroupKeys(mCurrentPrintSubItem)).Name, font10Regular, Brushes.Black, 10, yPos)
                            End If
                            e.Graphics.DrawString(mainGroupDict(mainGroupKeys(mCurrentPrintSubItem)).Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)

                            e.Graphics.DrawString(mainGroupDict(mainGroupKeys(mCurrentPrintSubItem)).Sum().ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        Next
                    Else
                        e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 18 ' Andre korreksjoner
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Andre korreksjoner", font10Regular, Brushes.Black, 0, yPos)
                    ' This section and Case 20 always print fixed zeros for both the count and the
                    ' amount.
                    e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 19 ' Utleveringskvitteringer
                    Dim preDeliveryLogs As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {8}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Utleveringskvitteringer", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(preDeliveryLogs.Count, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString(preDeliveryLogs.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 20
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawString("Treningskvitteringer", font10Regular, Brushes.Black, 0, yPos)
                    e.Graphics.DrawString(0, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 170, yPos, 70, font10Regular.Height), formatRight)
                    e.Graphics.DrawString((0).ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                    yPos += font10Regular.Height
                Case 21 ' Grand total
                    yPos += 10
                    ' The check reserves two lines because the labels and the values are drawn as
                    ' a pair. The width is split into three equal centered columns. With a width
                    ' of 350, each column is about 116.7 wide, and the third starts at 350 − 116.7
                    ' ≈ 233.3, so it ends exactly at the right edge.
                    If yPos + (font10Regular.GetHeight(e.Graphics) * 2) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    ' The sales, credit and total figures come from SignatureLog.GetGrandTotal for
                    ' this group up to the settlement time. They are fetched only after the fit
                    ' check has passed.
                    Dim grandTot As SignatureLog.GrandTotal = SignatureLog.GetGrandTotal(mSelviFen.SelviFenGroup.ID, mSelviFen.DateTime)
                    e.Graphics.DrawString("Grand total salg", font10Regular, Brushes.Black, New RectangleF(0, yPos, (printAreaWidth - leftMargin) / 3, font10Regular.Height), format)
                    e.Graphics.DrawString("Grand total retur", font10Regular, Brushes.Black, New RectangleF((printAreaWidth - leftMargin) / 3, yPos, (printAreaWidth - leftMargin) / 3, font10Regular.Height), format)
                    e.Graphics.DrawString("Grand total netto", font10Regular, Brushes.Black, New RectangleF(printAreaWidth - (printAreaWidth - leftMargin) / 3, yPos, (printAreaWidth - leftMargin) / 3, font10Regular.Height), format)
                    yPos += font10Regular.Height
                    e.Graphics.DrawString(grandTot.Sales.ToString("n"), font10Regular, Brushes.Black, New RectangleF(0, yPos, (printAreaWidth - leftMargin) / 3, font10Regular.Height), format)
                    e.Graphics.DrawString(grandTot.Credit.ToString("n"), font10Regular, Brushes.Black, New RectangleF((printAreaWidth - leftMargin) / 3, yPos, (printAreaWidth - leftMargin) / 3, font10Regular.Height), format)
                    e.Graphics.DrawString(grandTot.Total.ToString("n"), font10Regular, Brushes.Black, New RectangleF(printAreaWidth - (printAreaWidth - leftMargin) / 3, yPos, (printAreaWidth - leftMargin) / 3, font10Regular.Height), format)
                    yPos += font10Regular.Height

                Case 22 ' Antall treningskvitteringer

                Case 23 ' Tillegg
                    Dim invApproval As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {27}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    ' The section is skipped entirely when there are no matching log entries. It
                    ' uses fixed columns at x=110 and x=180, each 70 wide, unlike the
                    ' width-relative columns used by the other sections.
                    If invApproval.Count > 0 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Godkjente fakturaer", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(invApproval.Count, font10Regular, Brushes.Black, New RectangleF(110, yPos, 70, font10Regular.Height), formatRight)
                        e.Graphics.DrawString(invApproval.Sum(Function(item) item.Amount).ToString("n"), font10Regular, Brushes.Black, New RectangleF(180, yPos, 70, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 24 ' Salg pr gavekort
                    If mSelviFen.GiftCardSales <> 0 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Salg gavekort", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(mSelviFen.GiftCardSales.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 25 ' Forhåndsbetaling
                    ' Adds up only the lines of the configured prepayment article, the same lines
                    ' that Cases 2, 3 and 7 leave out. The row is printed only when the total is
                    ' nonzero.
                    Dim prePaymentAmnt As Decimal = 0
                    For Each ord In mSelviFen.Orders
                        For Each ordLine In ord.OrderLines
                            If ordLine.Article.ID = mSetup.PrePaymentArticleID Then prePaymentAmnt += ordLine.Amount
                        Next
                    Next
                    If prePaymentAmnt <> 0 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Forhåndsbetaling", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(prePaymentAmnt.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 26 ' Betaling av faktura
                    If mSelviFen.Deposits.Count > 0 Then
                        ' The heading advances yPos itself, so the rows follow directly under it.
                        ' Each row shows the customer number prefixed with "K" and the invoice
                        ' number prefixed with "F", with the amount right-aligned in a rectangle
                        ' from x=150 to x=280.
                        If mCurrentPrintSubItem = -1 Then
                            yPos += 10
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString("Betaling av faktura", New Font("Arial", 10, FontStyle.Regular), Brushes.Black, 0, yPos)
                            yPos += font10Regular.Height
                            mCurrentPrintSubItem = 0
                        End If
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.Deposits.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim depo As Deposit = mSelviFen.Deposits(mCurrentPrintSubItem)
                            e.Graphics.DrawString("K" & depo.Customer.CustomerNo & ", F" & depo.InvoiceNo, New Font("Arial", 10, FontStyle.Regular), Brushes.Black, New RectangleF(10, yPos, 150, font10Regular.Height))
                            e.Graphics.DrawString(depo.Amount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(150, yPos, 130, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        Next
                    End If

                Case 27 ' Uttak og innskudd(-)
                    If mSelviFen.CashWithDrawals.Count > 0 Then
                        If mCurrentPrintSubItem = -1 Then
                            yPos += 10
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString("Uttak og innskudd(-) i kasse", New Font("Arial", 10, FontStyle.Regular), Brushes.Black, 0, yPos)
                            yPos += font10Regular.Height
                            mCurrentPrintSubItem = 0
                        End If
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.CashWithDrawals.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim cashWithd As CashWithdrawal = mSelviFen.CashWithDrawals(mCurrentPrintSubItem)
                            e.Graphics.DrawString(cashWithd.Employee.Name & ", " & cashWithd.Description, New Font("Arial", 10, FontStyle.Regular), Brushes.Black, New RectangleF(10, yPos, 150, font10Regular.Height))
                            e.Graphics.DrawString(cashWithd.Amount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(150, yPos, 130, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        Next
                        ' The total line is added only for two or more withdrawals and needs two
                        ' lines plus 2 units for the rule. If it does not fit, the Exit leaves
                        ' mCurrentPrintSubItem at the row count, so the next page's For loop draws
                        ' no rows and prints only the rule and the total there.
                        If mSelviFen.CashWithDrawals.Count > 1 Then
                            If yPos + (font10Regular.GetHeight(e.Graphics) * 2) + 2 > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim totalCashWithdrawals As Decimal = 0
                            For Each cashW In mSelviFen.CashWithDrawals
                                totalCashWithdrawals += cashW.Amount
                            Next
                            e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                            yPos += 2
                            e.Graphics.DrawString("Totalt uttak", font10Regular, Brushes.Black, New RectangleF(10, yPos, 150, font10Regular.Height))
                            e.Graphics.DrawString(totalCashWithdrawals.ToString("n"), font10Regular, Brushes.Black, New RectangleF(150, yPos, 130, font10Regular.Height), formatRight)
                            ' Advances two line heights, so one blank line follows the total.
                            yPos += font10Regular.Height * 2
                        End If
                    End If

                Case 28 ' Ekstra informasjon
                    yPos += 10
                    If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                        e.HasMorePages = True
                        Exit Sub
                    End If
                    e.Graphics.DrawLine(Pens.Black, leftMargin, yPos, printAreaWidth, yPos)
                    yPos += 1
                    e.Graphics.DrawString("Ekstra informasjon", font10Bold, Brushes.Black, 0, yPos)
                    yPos += font10Bold.Height
                    mCurrentPrintSubItem = 0
                Case 29 ' tall fra bankterminal
                    yPos += 10
                    ' With calculated values, two lines are reserved, and the bank turnover is
                    ' printed only when it is nonzero. Otherwise the whole block is reserved at
                    ' once: one line per SelviFenLine plus two. Lines with a zero amount are
                    ' skipped, and the tip and difference lines are printed in brackets with
                    ' indentation.
                    If mSelviFen.UseCalculatedValues Then
                        If yPos + (font10Regular.GetHeight(e.Graphics) * 2) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        If mSelviFen.SalesBank <> 0 Then
                            e.Graphics.DrawString("Beregnet omsetning bank", font10Regular, Brushes.Black, 0, yPos)
                            e.Graphics.DrawString(mSelviFen.SalesBank.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        End If
                    Else
                        If mSelviFen.SumLineAmounts <> 0 Then
                            If yPos + font10Regular.GetHeight(e.Graphics) * (mSelviFen.SelviFenLines.Count + 2) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString("Omsetning bank", font10Regular, Brushes.Black, 0, yPos)
                            e.Graphics.DrawString(mSelviFen.SumLineAmounts.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                            For Each dTl In mSelviFen.SelviFenLines
                                If dTl.Amount <> 0 Then
                                    e.Graphics.DrawString(dTl.Name, font10Regular, Brushes.Black, 10, yPos)
                                    e.Graphics.DrawString(dTl.Amount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 80, font10Regular.Height), formatRight)
                                    yPos += font10Regular.Height
                                End If
                            Next
                            If mSelviFen.ExtraAmount <> 0 Then
                                e.Graphics.DrawString("(Herav tips", font10Regular, Brushes.Black, 20, yPos)
                                e.Graphics.DrawString(mSelviFen.ExtraAmount.ToString("n") & ")", font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 90, font10Regular.Height), formatRight)
                                yPos += font10Regular.Height
                            End If
                            ' The difference line is printed when the summed line amounts differ
                            ' from SalesBank. For example, 1000 against 980 prints a difference of
                            ' 20.00.
                            If mSelviFen.SumLineAmounts <> mSelviFen.SalesBank Then
                                e.Graphics.DrawString("(Diff kvitteringer", font10Regular, Brushes.Black, 20, yPos)
                                e.Graphics.DrawString((mSelviFen.SumLineAmounts - mSelviFen.SalesBank).ToString("n") & ")", font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 90, font10Regular.Height), formatRight)
                                yPos += font10Regular.Height
                            End If
                        End If
                    End If
                    ' The top-up line is drawn after either branch whenever LoadEPurseCards is
                    ' nonzero, without a fit check of its own.
                    If mSelviFen.LoadEPurseCards <> 0 Then
                        e.Graphics.DrawString("(Herav påfylling", font10Regular, Brushes.Black, 10, yPos)
                        e.Graphics.DrawString(mSelviFen.LoadEPurseCards.ToString("n") & ")", font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 90, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 30 ' Utskrevne tilgodelapper
                    Dim credVouchers As Decimal = 0
                    ' Only refund-note orders count here. For each one, the order amount is
                    ' subtracted and its payments are added back. For example, an order of 200
                    ' with payments of 50 adds 50 − 200 = −150. The row is left out when the
                    ' result is zero.
                    For Each ord In mSelviFen.Orders
                        If ord.RefundNote Then
                            credVouchers -= ord.Amount
                            For Each cpmnt In ord.CashPayments
                                credVouchers += cpmnt.Amount
                            Next
                        End If
                    Next
                    If credVouchers <> 0 Then
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        e.Graphics.DrawString("Utskrevne tilgodelapper", font10Regular, Brushes.Black, 0, yPos)
                        e.Graphics.DrawString(credVouchers.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                        yPos += font10Regular.Height
                    End If

                Case 31 ' Betaling med valuta
                    If mZReport Then
                        If mSelviFen.Currencies.Count > 0 Then
                            If mCurrentPrintSubItem = -1 Then
                                yPos += 10
                                If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If
                                e.Graphics.DrawString("Betaling med valuta", New Font("Arial", 10, FontStyle.Regular), Brushes.Black, 0, yPos)
                                yPos += font10Regular.Height
                                mCurrentPrintSubItem = 0
                            End If
                            ' Each currency row reserves one line, or two when a counted
                            ' difference exists, so the extra counted line stays on the same page
                            ' as its currency. The foreign amount ends 120 units left of the right
                            ' edge, and the converted amount ends at the edge.
                            For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.Currencies.Count - 1
                                Dim currencyData As SelviFenCurrency = mSelviFen.Currencies(mCurrentPrintSubItem)
                                If yPos + (font10Regular.GetHeight(e.Graphics) * (1 + If(currencyData.CurrencyDifference <> 0, 1, 0))) > printAreaHeight Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If


                                e.Graphics.DrawString(currencyData.Currency.ISO, font10Regular, Brushes.Black, 0, yPos)
                                e.Graphics.DrawString(currencyData.CurrencyAmount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 120, font10Regular.Height), formatRight)
                                e.Graphics.DrawString(currencyData.Amount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                                yPos += font10Regular.Height
                                If currencyData.CurrencyDifference <> 0 Then
                                    e.Graphics.DrawString("  (Opptalt " & currencyData.CountedCurrency.ToString("n") & " " & currencyData.Currency.ISO & " = " & currencyData.CountedAmount.ToString("n") & ")", font10Regular, Brushes.Black, 0, yPos)
                                    yPos += font10Regular.Height
                                End If


                            Next
                        End If
                    End If

                Case 32 ' Tall fra bankterminal
                    ' Printed only for a Z-report that uses calculated values and has a positive
                    ' line total. The heading and the total are reserved together as two lines.
                    ' Unlike Case 29, every SelviFenLine is listed here, including lines with a
                    ' zero amount.
                    If mZReport AndAlso mSelviFen.UseCalculatedValues AndAlso mSelviFen.SumLineAmounts > 0 Then
                        If mCurrentPrintSubItem = -1 Then
                            yPos += 10
                            If yPos + (font10Regular.GetHeight(e.Graphics) * 2) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString("Tall fra bankterminal", font10Regular, Brushes.Black, 0, yPos)
                            yPos += font10Regular.Height
                            e.Graphics.DrawString("Omsetning bank", font10Regular, Brushes.Black, 0, yPos)
                            e.Graphics.DrawString(mSelviFen.SumLineAmounts.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                            mCurrentPrintSubItem = 0
                        End If
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.SelviFenLines.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim dTl As SelviFenLine = mSelviFen.SelviFenLines(mCurrentPrintSubItem)
                            e.Graphics.DrawString(dTl.Name, font10Regular, Brushes.Black, 10, yPos)
                            e.Graphics.DrawString(dTl.Amount.ToString("n"), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - 80, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        Next
                    End If

                Case 33 ' Opptalte valører
                    If mZReport AndAlso mSetupPrinting.PrintCashCounts AndAlso mSelviFen.CashCounts.Count > 0 Then
                        If mCurrentPrintSubItem = -1 Then
                            yPos += 10
                            If yPos + (font10Regular.GetHeight(e.Graphics) * 2) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString("Opptalte valører", font10Regular, Brushes.Black, 0, yPos)
                            yPos += font10Regular.Height
                            mCurrentPrintSubItem = 0
                        End If
                        ' Each denomination is named from RegionalInfo.Denominations when that
                        ' table has an entry for it. Otherwise the decimal value itself is printed
                        ' as the name. The count is right-aligned in a narrow column and the name
                        ' is printed to its right.
                        Dim denominationNames As Dictionary(Of Decimal, String) = RegionalInfo.Denominations
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To mSelviFen.CashCounts.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim cashCount As SelviFenCashCount = mSelviFen.CashCounts(mCurrentPrintSubItem)
                            Dim denominationName As String
                            If denominationNames.ContainsKey(cashCount.Denomination) Then
                                denominationName = denominationNames(cashCount.Denomination)

                            Else
                                denominationName = cashCount.Denomination
                            End If
                            e.Graphics.DrawString(cashCount.Count, New Font("Arial", 10, FontStyle.Regular), Brushes.Black, New RectangleF(10, yPos, 40, font10Regular.Height), formatRight)
                            e.Graphics.DrawString(denominationName, font10Regular, Brushes.Black, New RectangleF(60, yPos, 230, font10Regular.Height))
                            yPos += font10Regular.Height
                        Next
                        ' The summary needs two lines plus 4 units for the rule. If it does not
                        ' fit, mCurrentPrintSubItem is left at the number of counts, so the next
                        ' page skips all the rows and prints only the summary.
                        If yPos + (font10Regular.GetHeight(e.Graphics) * 2) + 4 > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        Dim coinCount As Integer = 0
                        Dim coinAmount As Decimal = 0
                        Dim billCount As Integer = 0
                        Dim billAmount As Decimal = 0
                        ' Denominations larger than RegionalInfo.LargestCoin are counted as notes,
                        ' and the rest as coins, each with a count and a value of count ×
                        ' denomination. For example, with a largest coin of 20, three 50s give 3
                        ' notes worth 150, and four 20s give 4 coins worth 80. A summary line is
                        ' printed only when its count is above zero.
                        For Each cashCount In mSelviFen.CashCounts
                            If cashCount.Denomination > RegionalInfo.LargestCoin Then
                                billCount += cashCount.Count
                                billAmount += cashCount.Count * cashCount.Denomination
                            Else
                                coinCount += cashCount.Count
                                coinAmount += cashCount.Count * cashCount.Denomination
                            End If
                        Next
                        e.Graphics.DrawLine(Pens.Black, 0, yPos, printAreaWidth, yPos)
                        yPos += 4

                        If billCount > 0 Then
                            e.Graphics.DrawString(billCount & " sedler, tilsammen " & billAmount.ToString("n"), New Font("Arial", 10, FontStyle.Regular), Brushes.Black, 10, yPos)
                            yPos += font10Regular.Height

                        End If
                        If coinCount > 0 Then
                            e.Graphics.DrawString(coinCount & " mynter, tilsammen " & coinAmount.ToString("n"), New Font("Arial", 10, FontStyle.Regular), Brushes.Black, 10, yPos)
                            yPos += font10Regular.Height
                        End If
                    End If

                Case 34 ' Oppgjort ved kasseskuff
                    Dim boxOpenings As List(Of Log.LogItem) = Log.ReadLog(lastDTDate, mSelviFen.DateTime, {2, 20}, 0, String.Empty, 0, 0, String.Empty, New Nullable(Of Integer)(mSelviFen.SelviFenGroup.ID), CType(-1, OrderType), -1, Nothing, Nothing)
                    If boxOpenings.Count > 0 Then

                        ' The heading and the period line are reserved together as two lines. The
                        ' period is printed in an 8-point font but advances by the 10-point line
                        ' height.
                        If mCurrentPrintSubItem = -1 Then
                            yPos += 10
                            If yPos + (font10Regular.GetHeight(e.Graphics) * 2) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            e.Graphics.DrawString("Åpning av kasseskuff", font10Regular, Brushes.Black, 0, yPos)
                            yPos += font10Regular.Height
                            If lastDTDate.HasValue Then
                                e.Graphics.DrawString(lastDTDate.Value.ToString("d.M.yyyy kl. HH:mm") & " til " & mSelviFen.DateTime.ToString("d.M.yyyy kl. HH:mm"), New Font("Arial", 8, FontStyle.Regular), Brushes.Black, 0, yPos)
                            Else
                                e.Graphics.DrawString("Fram til " & mSelviFen.DateTime.ToString("d.M.yyyy kl. HH:mm"), New Font("Arial", 8, FontStyle.Regular), Brushes.Black, 0, yPos)

                            End If
                            yPos += font10Regular.Height
                            mCurrentPrintSubItem = 0
                        End If
                        ' A SortedDictionary keyed by employee ID counts the log entries per
                        ' employee and returns them in ascending ID order. Copying them into an
                        ' array lets the saved index pick the same employee again on the next
                        ' page.
                        Dim distinctOpenings As New SortedDictionary(Of Integer, Integer)
                        For Each boxOpening As Log.LogItem In boxOpenings
                            If distinctOpenings.ContainsKey(boxOpening.EmployeeId) Then
                                distinctOpenings(boxOpening.EmployeeId) += 1
                            Else
                                distinctOpenings.Add(boxOpening.EmployeeId, 1)
                            End If
                        Next
                        Dim openingsArray(distinctOpenings.Count - 1) As KeyValuePair(Of Integer, Integer)
                        distinctOpenings.CopyTo(openingsArray, 0)
                        For mCurrentPrintSubItem = mCurrentPrintSubItem To distinctOpenings.Count - 1
                            If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            Dim distinctOpening As KeyValuePair(Of Integer, Integer) = openingsArray(mCurrentPrintSubItem)
                            e.Graphics.DrawString(New Employee(distinctOpening.Key).Name, New Font("Arial", 10, FontStyle.Regular), Brushes.Black, New RectangleF(10, yPos, 100, font10Regular.Height))
                            e.Graphics.DrawString(distinctOpening.Value, font10Regular, Brushes.Black, New RectangleF(printAreaWidth - leftMargin - 100, yPos, 100, font10Regular.Height), formatRight)
                            yPos += font10Regular.Height
                        Next
                    End If

                Case 35 ' kommentarer
                    If mZReport Then
                        ' In this section mCurrentPrintSubItem is a character offset into
                        ' SelviFenText. Turning -1 into 0 makes the first page start at the
                        ' beginning of the text.
                        If mCurrentPrintSubItem = -1 Then
                            mCurrentPrintSubItem = 0
                        End If
                        yPos += 10
                        If yPos + font10Regular.GetHeight(e.Graphics) > printAreaHeight Then
                            e.HasMorePages = True
                            Exit Sub
                        End If

                        Dim linesFilled As Integer
                        Dim charsFitted As Integer
                        Dim sf As New StringFormat(StringFormatFlags.LineLimit)
                        ' A single tab stop the width of seven zeros lets tab-separated text in
                        ' SelviFenText line up in columns.
                        sf.SetTabStops(0.0F, {e.Graphics.MeasureString("0000000", font10Regular).Width})
                        ' MeasureString with LineLimit, limited to the width and the height left
                        ' on the page, reports how many characters fit as whole lines. The drawing
                        ' rectangle below is given that measured height, so only those lines
                        ' appear on this page.
                        Dim size As SizeF = e.Graphics.MeasureString(mSetupPrinting.SelviFenText.Substring(mCurrentPrintSubItem), font10Regular, New SizeF(printAreaWidth - leftMargin, printAreaHeight - yPos), sf, charsFitted, linesFilled)

                        e.Graphics.DrawString(mSetupPrinting.SelviFenText.Substring(mCurrentPrintSubItem), font10Regular, Brushes.Black, New RectangleF(leftMargin, yPos, printAreaWidth - leftMargin, size.Height), format)
                        ' When only part of the remaining text fits, the offset moves forward by
                        ' the number of characters drawn and the rest goes to the next page. For
                        ' example, with 500 characters left and 320 fitting, the next page draws
                        ' Substring(320).
                        If charsFitted < mSetupPrinting.SelviFenText.Substring(mCurrentPrintSubItem).Length Then
                            mCurrentPrintSubItem += charsFitted
                            e.HasMorePages = True
                            Exit Sub
                        End If
                    End If
            End Select
            ' Reached only when a section has finished without a page break. Moving to the next
            ' section and resetting the sub-item to -1 makes that section draw its heading again.
            ' After section 35 the loop ends with HasMorePages still false, which ends the print
            ' job.
            mCurrentPrintItem += 1
            mCurrentPrintSubItem = -1
        End While
    End Sub

End Class
