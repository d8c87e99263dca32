' Prints the order-line section of an invoice and resumes across pages, returning True when the
' page is full and False when everything has been printed. Progress lives in shared fields:
' mCurrentOrder, mCurrentLine, mOrderLinePosition (the sub-step within a line) and
' mOrderLinePositionCounter (an offset inside a text or list). Before drawing anything, each block
' checks that it fits above BottomMargin. If it doesn't, the method returns at once without moving
' the cursor, so the next page call repeats that same block. PositionY is passed ByRef and moves
' down as content is drawn, so the caller continues below the last printed row.
Imports System.Drawing.Printing
Partial Public Class PrintInvoice

  ''' <summary>
  ''' Returns True to ask for another page and False once every order and the offer footnote are
  ''' done. The caller should call it again on each new page with PositionY reset, keeping all the
  ''' m-fields untouched between calls.
  ''' </summary>
  Private Function mPrintOrderLines(ByRef PositionY As Integer, ByVal RightMargin As Integer, ByVal BottomMargin As Integer, e As PrintPageEventArgs, Culture As System.Globalization.CultureInfo) As Boolean
    Dim tmpSizeF As SizeF
    Dim LineHeight As Integer

    ' Row height for article lines is the taller of the standard and line fonts, so mixed-font
    ' rows never overlap.
    LineHeight = CInt(StdFont.GetHeight(e.Graphics))
    If LineFont.GetHeight(e.Graphics) > LineHeight Then LineHeight = CInt(LineFont.GetHeight(e.Graphics))

    While mCurrentOrder < mOrders.Count
      ' Order headers appear only on invoices with several orders. mLastHeaderOrderId stops a
      ' header from being redrawn, or counted into mSubTotal a second time, when a page break
      ' happens later while mCurrentLine is still 0.
      If mCurrentLine = 0 AndAlso mOrders.Count > 1 AndAlso mLastHeaderOrderId <> mCurrentOrder Then
        ' A customer heading opens each run of orders from one customer. mSubTotal restarts here,
        ' so the customer sum covers only consecutive orders of that customer.
        If mMultipleCustomers AndAlso mLastCustomerId <> mOrders(mCurrentOrder).Customer.ID Then
          ' Requires room for three bold lines plus the 5-unit gap, so a customer heading is not
          ' left alone at the bottom of a page.
          If PositionY + 5 + BldFont.GetHeight(e.Graphics) * 3 > BottomMargin Then Return True
          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderedBy", Culture) & " " & mOrders(mCurrentOrder).Customer.CustomerNo & " " & mOrders(mCurrentOrder).Customer.Name, BldFont, Brushes.Black, 0, PositionY)
          PositionY = CInt(PositionY + BldFont.GetHeight(e.Graphics))
          mLastCustomerId = mOrders(mCurrentOrder).Customer.ID
          mSubTotal = 0
        End If
        PositionY += 5

        ' Checks room for the bold header plus the small-font delivery line, if there is one,
        ' before anything of the order header is drawn.
        If PositionY + BldFont.GetHeight(e.Graphics) + If(mOrders(mCurrentOrder).DeliveryName <> String.Empty, SmlFont.GetHeight(e.Graphics), 0.0F) > BottomMargin Then Return True

        ' The bold header text is measured so that the reference text can start 30 units to the
        ' right of it on the same row.
        Dim tmpOrderHeaderText As String = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture) & " " & mOrders(mCurrentOrder).ID & " - " & mOrders(mCurrentOrder).OrderDate.ToString("d", Culture)
        Dim tmpBoldStringWidth As Single = e.Graphics.MeasureString(tmpOrderHeaderText, BldFont).Width
        Dim tmpRowText As String = String.Empty
        If mOrders(mCurrentOrder).Reference <> String.Empty Then
          If tmpRowText <> String.Empty Then tmpRowText &= "   "
          tmpRowText &= My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture) & ": " & mOrders(mCurrentOrder).Reference
        End If
        If mOrders(mCurrentOrder).YourRef <> String.Empty Then
          If tmpRowText <> String.Empty Then tmpRowText &= "   "
          tmpRowText &= My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", Culture) & ": " & mOrders(mCurrentOrder).YourRef
        End If
        If mOrders(mCurrentOrder).Project.ID > 0 AndAlso Not mSetupPrinting.NoInvoiceProjectInfo Then
          If tmpRowText <> String.Empty Then tmpRowText &= "   "
          tmpRowText &= My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & mOrders(mCurrentOrder).Project.ProjectNo & " " & mOrders(mCurrentOrder).Project.Name & ", " & mOrders(mCurrentOrder).Project.Description
        End If
        ' The "our reference" part is always appended, joined to the earlier parts by three
        ' spaces, like every other part.
        If tmpRowText <> String.Empty Then tmpRowText &= "   "
        tmpRowText &= My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture) & ": " & mOrders(mCurrentOrder).Employee.Name
        If tmpRowText <> String.Empty Then
          ' Wraps the reference text into the width between the header text (plus 30) and 20 units
          ' left of the amount column. The returned height can therefore be several bold lines.
          tmpSizeF = e.Graphics.MeasureString(tmpRowText, BldFont, CInt(mAmountPos - 20 - tmpBoldStringWidth - 30))
          ' If the wrapped block does not fit, the method returns before the header is drawn or
          ' marked as printed, so the whole header is tried again on the next page.
          If PositionY + tmpSizeF.Height + If(mOrders(mCurrentOrder).DeliveryName <> String.Empty, SmlFont.GetHeight(e.Graphics), 0.0F) > BottomMargin Then Return True
          e.Graphics.DrawString(tmpRowText, BldFont, Brushes.Black, New RectangleF(tmpBoldStringWidth + 30, PositionY, tmpSizeF.Width, tmpSizeF.Height))
        End If
        e.Graphics.DrawString(tmpOrderHeaderText, BldFont, Brushes.Black, 0, PositionY)

        ' Holds the order's non-deductible VAT, if any. It is Nothing when there is none, and the
        ' net amounts below then stand alone.
        Dim tmpVatSpecification As VatSpecification = VatSpecification.GetNotDecuctable(mOrders(mCurrentOrder).VatSpecification)

        ' For customers grouped without lines, the order total goes in the amount column of the
        ' header row, because the lines themselves are skipped further down.
        If mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines Then
          ' VAT invoices show the gross Amount. With an automatic invoice fee, the fee including
          ' its VAT is subtracted, because the fee gets its own row. For example, a fee of 50 at
          ' 25% removes 62.50.
          If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer.InvoiceWithVat Then
            If mSetup.AutomaticInvoiceFee Then
              e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).Amount - mOrders(mCurrentOrder).InvoiceFeeAmount * (1 + mOrders(mCurrentOrder).InvoiceFeeVat / 100)).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
            Else
              e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).Amount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
            End If
          Else
            ' On net invoices, non-deductible VAT is added to the net amount. The automatic fee is
            ' subtracted net, without its VAT.
            If tmpVatSpecification Is Nothing Then
              If mSetup.AutomaticInvoiceFee Then
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount - mOrders(mCurrentOrder).InvoiceFeeAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              Else
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              End If
            Else
              If mSetup.AutomaticInvoiceFee Then
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount + tmpVatSpecification.Vat - mOrders(mCurrentOrder).InvoiceFeeAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              Else
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount + tmpVatSpecification.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              End If
            End If
          End If
        End If

        ' Moves below the header by the height of the wrapped reference block, or by one bold line
        ' when nothing was measured.
        If tmpSizeF.IsEmpty Then
          PositionY = CInt(PositionY + BldFont.GetHeight(e.Graphics))
        Else
          PositionY = CInt(PositionY + tmpSizeF.Height)
        End If

        ' The delivery line joins name, both address lines, postcode and city with commas, and
        ' adds the delivery date in brackets. Empty parts are left out, but the postcode and city
        ' appear together if either one is set.
        If mOrders(mCurrentOrder).DeliveryName <> String.Empty Then
          Dim DeliveryInfo As String = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveredTo", Culture) & " " & mOrders(mCurrentOrder).DeliveryName
          If mOrders(mCurrentOrder).DeliveryAddress1 <> String.Empty Then
            DeliveryInfo &= ", " & mOrders(mCurrentOrder).DeliveryAddress1
          End If
          If mOrders(mCurrentOrder).DeliveryAddress2 <> String.Empty Then
            DeliveryInfo &= ", " & mOrders(mCurrentOrder).DeliveryAddress2
          End If
          If mOrders(mCurrentOrder).DeliveryZip <> String.Empty OrElse mOrders(mCurrentOrder).DeliveryCity <> String.Empty Then
            DeliveryInfo &= ", " & mOrders(mCurrentOrder).DeliveryZip & " " & mOrders(mCurrentOrder).DeliveryCity
          End If
          If mOrders(mCurrentOrder).DeliveryDate.HasValue Then
            ' The date format comes from CustomFormats for the order's delivery date, with the
            ' short date pattern "d" as the default.
            DeliveryInfo &= " (" & mOrders(mCurrentOrder).DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")) & ")"
          End If
          e.Graphics.DrawString(DeliveryInfo, SmlFont, Brushes.Black, 0, PositionY)
          PositionY = CInt(PositionY + SmlFont.GetHeight(e.Graphics))
        End If

        mLastHeaderOrderId = mCurrentOrder

        ' Adds to the customer subtotal on the same basis as the order sum: gross on VAT invoices,
        ' otherwise net plus any non-deductible VAT. Any invoice fee is included.
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer.InvoiceWithVat Then
          mSubTotal += mOrders(mCurrentOrder).Amount
        Else
          If tmpVatSpecification Is Nothing Then
            mSubTotal += mOrders(mCurrentOrder).NetAmount
          Else
            mSubTotal += mOrders(mCurrentOrder).NetAmount + tmpVatSpecification.Vat
          End If
        End If
      End If

      ' The order's info text prints once under the header when the order template allows it.
      ' mInfoHeaderOrderId keeps it from repeating on a later page once it has been printed in
      ' full.
      If mCurrentLine = 0 AndAlso mOrders(mCurrentOrder).Info <> String.Empty AndAlso mOrders(mCurrentOrder).OrderTemplate.PrintOrderInfoInvoice AndAlso mInfoHeaderOrderId <> mCurrentOrder Then
        If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then Return True
        Dim tmpString As String
        ' A non-zero counter means an earlier page printed only part of the info, so printing
        ' continues from that character offset.
        If mOrderLinePositionCounter = 0 Then
          tmpString = mOrders(mCurrentOrder).Info
        Else
          tmpString = mOrders(mCurrentOrder).Info.Substring(mOrderLinePositionCounter)
        End If
        Dim tmpCharsFitted As Integer
        Dim tmpLinesFilled As Integer
        ' LineLimit makes MeasureString count only whole lines that fit in the remaining height,
        ' so tmpCharsFitted marks exactly where the printed part ends.
        Dim sf As New StringFormat(StringFormatFlags.LineLimit)
        ' One tab stop the width of seven zeros lets tabbed info text line up in columns.
        sf.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
        Dim printSize As SizeF = e.Graphics.MeasureString(tmpString, InfoFont, New SizeF(mAmountPos - mDescriptionPos, BottomMargin - PositionY), sf, tmpCharsFitted, tmpLinesFilled)
        e.Graphics.DrawString(tmpString, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, PositionY), printSize), sf)
        ' Example: the info has 500 characters and 320 fit, so the counter becomes 320 and the
        ' next page prints Substring(320). The counter goes back to 0 only when the text has been
        ' printed in full.
        If tmpCharsFitted < tmpString.Length Then
          mOrderLinePositionCounter += tmpCharsFitted
          Return True
        Else
          mOrderLinePositionCounter = 0
        End If
        PositionY = CInt(PositionY + printSize.Height)
        mInfoHeaderOrderId = mCurrentOrder
      End If

      ' Skips every article line of a grouped-without-lines order by moving the line index to the
      ' end of its lines. This happens only when the invoice has several orders.
      If mOrders.Count > 1 AndAlso mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines Then
        mCurrentLine = mOrders(mCurrentOrder).OrderLines.Count
      End If

      While mCurrentLine < mOrders(mCurrentOrder).OrderLines.Count
        ' Lines marked hidden on invoice still print when their net amount is not zero.
        If Not mOrders(mCurrentOrder).OrderLines(mCurrentLine).Article.HideOnInvoice OrElse mOrders(mCurrentOrder).OrderLines(mCurrentLine).NetAmount <> 0 Then
          ' Each article line is a five-step sequence: main row, project, serial numbers, gift
          ' card numbers, then info text. mOrderLinePosition moves forward only after a step
          ' finishes, so a page break restarts the interrupted step.
          While mOrderLinePosition < 5
            Select Case mOrderLinePosition
              Case 0
                tmpSizeF = e.Graphics.MeasureString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Description, LineFont, CInt(mDescriptionWidth))
                ' Checks both the row height and the wrapped description height, because a long
                ' description can wrap to more than one row.
                If PositionY + LineHeight > BottomMargin OrElse PositionY + tmpSizeF.Height > BottomMargin Then Return True
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).ArticleNo, LineFont, Brushes.Black, New RectangleF(mArticleNoPos, PositionY, mArticleNoWidth, LineFont.GetHeight(e.Graphics)), Ellipsis)
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Description, LineFont, Brushes.Black, New RectangleF(mDescriptionPos, PositionY, mDescriptionWidth, tmpSizeF.Height), Ellipsis)
                ' The "0.###" format shows up to three decimals and drops trailing zeros, so 2.5
                ' prints as "2.5" and 3 prints as "3".
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Count.ToString("0.###", Culture), StdFont, Brushes.Black, New RectangleF(mCountPos, PositionY, mCountWidth, StdFont.GetHeight(e.Graphics)), Right)
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Article.Unit.Name, StdFont, Brushes.Black, New RectangleF(mUnitPos, PositionY, mUnitWidth, StdFont.GetHeight(e.Graphics)))
                ' The discount column exists only when it has a width. A zero discount shows the
                ' configured placeholder text, or stays blank if there is none.
                If mDiscountWidth > 0 Then
                  If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Discount = 0 AndAlso mSetupPrinting.InvoiceZeroDiscountString <> String.Empty Then
                    e.Graphics.DrawString(mSetupPrinting.InvoiceZeroDiscountString, StdFont, Brushes.Black, New RectangleF(mDiscountPos, PositionY, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)
                  ElseIf mOrders(mCurrentOrder).OrderLines(mCurrentLine).Discount <> 0 Then
                    e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Discount.ToString("#.##'%'", Culture), StdFont, Brushes.Black, New RectangleF(mDiscountPos, PositionY, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)
                  End If
                End If
                ' Gross price and amount print on VAT invoices and for lines whose VAT base is
                ' Contribution. All other lines print net values.
                If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer.InvoiceWithVat OrElse mOrders(mCurrentOrder).OrderLines(mCurrentLine).VatBase = DRANEVEX.VatBase.Contribution Then
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Price).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, PositionY, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Amount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
                Else
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).NetPrice).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, PositionY, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).NetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
                End If
                ' Lines with a Contribution VAT base show "-" in the VAT column. Other lines show
                ' the rate with no decimals, so 25 prints as "25".
                If mVatPos > 0 Then
                  If mOrders(mCurrentOrder).OrderLines(mCurrentLine).VatBase = DRANEVEX.VatBase.Contribution Then
                    e.Graphics.DrawString("-", StdFont, Brushes.Black, New RectangleF(mVatPos, PositionY, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
                  Else
                    e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).VatPercentage.ToString("0"), StdFont, Brushes.Black, New RectangleF(mVatPos, PositionY, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
                  End If
                End If
                ' Offer prices get an asterisk just right of the price column. The flag makes sure
                ' the explanatory footnote is printed after the last order.
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).GetPriceType = OLPriceType.Offer Then
                  e.Graphics.DrawString("*", StdFont, Brushes.Black, mPricePos + mPriceWidth, PositionY)
                  mOfferPriceMarked = True
                End If
                ' Moves down by the taller of the wrapped description and the standard row height.
                If tmpSizeF.Height > LineHeight Then
                  PositionY = CInt(PositionY + tmpSizeF.Height)
                Else
                  PositionY += LineHeight
                End If
              Case 1
                ' Room for one standard line is checked even when no project line will be printed.
                If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then Return True
                ' A project line appears only when the line's project differs from the order's
                ' project and project info is enabled for invoices.
                If mOrders(mCurrentOrder).Project.ID <> mOrders(mCurrentOrder).OrderLines(mCurrentLine).Project.ID AndAlso Not mSetupPrinting.NoInvoiceProjectInfo Then
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & mOrders(mCurrentOrder).OrderLines(mCurrentLine).Project.ProjectNo & " " & mOrders(mCurrentOrder).OrderLines(mCurrentLine).Project.Name, StdFont, Brushes.Black, New RectangleF(mDescriptionPos, PositionY, mDescriptionWidth, StdFont.GetHeight(e.Graphics)))
                  PositionY = CInt(PositionY + StdFont.GetHeight(e.Graphics))
                End If
              Case 2
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).SerialNumbers.Count > 0 Then
                  If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then Return True
                  ' The label is drawn each time this step is entered, so on a continuation page
                  ' it appears again next to the first remaining serial number.
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture), StdFont, Brushes.Black, mDescriptionPos, PositionY)
                  ' mOrderLinePositionCounter indexes the next serial number, so a page break
                  ' resumes with the first one not yet printed. It returns to 0 when the list is
                  ' done, so the next step starts fresh.
                  While mOrderLinePositionCounter < mOrders(mCurrentOrder).OrderLines(mCurrentLine).SerialNumbers.Count
                    If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then Return True
                    e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).SerialNumbers(mOrderLinePositionCounter).SerialNumber, StdFont, Brushes.Black, New RectangleF(mDescriptionPos + mSerialNoTextWidth + 10, PositionY, mDescriptionWidth - mSerialNoTextWidth, StdFont.GetHeight(e.Graphics)))
                    PositionY = CInt(PositionY + StdFont.GetHeight(e.Graphics))
                    mOrderLinePositionCounter += 1
                  End While
                  mOrderLinePositionCounter = 0
                End If
              Case 3
                ' Gift card numbers are listed only for the article set up as the centralized gift
                ' card.
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Article.ID = mSetup.CentralizedGiftCardId Then
                  ' The numbers are fetched again each time this step is entered. The saved
                  ' counter then indexes into the newly fetched list.
                  Dim tmpGiftCardNo As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, mOrders(mCurrentOrder).OrderLines(mCurrentLine).ID)
                  While mOrderLinePositionCounter < tmpGiftCardNo.Count
                    If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then Return True
                    ' Gift card numbers use the same indent as serial numbers, but no label is
                    ' printed for them.
                    e.Graphics.DrawString(tmpGiftCardNo(mOrderLinePositionCounter), StdFont, Brushes.Black, New RectangleF(mDescriptionPos + mSerialNoTextWidth + 10, PositionY, mDescriptionWidth - mSerialNoTextWidth, StdFont.GetHeight(e.Graphics)))
                    PositionY = CInt(PositionY + StdFont.GetHeight(e.Graphics))
                    mOrderLinePositionCounter += 1
                  End While
                  mOrderLinePositionCounter = 0
                End If
              Case 4
                ' The line info wraps from the description column to the right edge of the count
                ' column. It continues across pages with the same character-offset scheme as the
                ' order info.
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Info <> String.Empty Then
                  Dim tmpString As String
                  If mOrderLinePositionCounter = 0 Then
                    tmpString = mOrders(mCurrentOrder).OrderLines(mCurrentLine).Info
                  Else
                    tmpString = mOrders(mCurrentOrder).OrderLines(mCurrentLine).Info.Substring(mOrderLinePositionCounter)
                  End If
                  Dim tmpCharsFitted As Integer
                  Dim tmpLinesFilled As Integer
                  Dim sf As New StringFormat(StringFormatFlags.LineLimit)
                  sf.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
                  Dim printSize As SizeF = e.Graphics.MeasureString(tmpString, InfoFont, New SizeF(mCountPos + mCountWidth - mDescriptionPos, BottomMargin - PositionY), sf, tmpCharsFitted, tmpLinesFilled)
                  e.Graphics.DrawString(tmpString, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, PositionY), printSize), sf)
                  If tmpCharsFitted < tmpString.Length Then
                    mOrderLinePositionCounter += tmpCharsFitted
                    Return True
                  Else
                    mOrderLinePositionCounter = 0
                  End If
                  PositionY = CInt(PositionY + printSize.Height)
                End If
            End Select
            mOrderLinePosition += 1
          End While
        End If
        ' Moves to the next line and resets the step, even when the line was hidden and none of
        ' its steps ran.
        mCurrentLine += 1
        mOrderLinePosition = 0
      End While

      ' The fee row is left out for grouped-without-lines orders on invoices with several orders,
      ' unless the fee is automatic. In that case it was already subtracted from the header total.
      If mOrders(mCurrentOrder).InvoiceFeeAmount <> 0 AndAlso (Not (mOrders.Count <> 1 AndAlso mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines) OrElse mSetup.AutomaticInvoiceFee) Then
        If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then Return True
        ' The label goes in a 300-unit box that ends 20 units left of the amount column. The
        ' amount box below is widened 30 units to the left.
        e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(mAmountPos - 320, PositionY, 300, StdFont.GetHeight(e.Graphics)), Right)
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer.InvoiceWithVat Then
          ' On VAT invoices the fee is shown with its VAT added. For example, 50 at 25% prints as
          ' 62.50.
          e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).InvoiceFeeAmount * (1 + mOrders(mCurrentOrder).InvoiceFeeVat / 100)).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, StdFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).InvoiceFeeAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, StdFont.GetHeight(e.Graphics)), Right)
        End If
        PositionY = CInt(PositionY + StdFont.GetHeight(e.Graphics))
      End If

      Dim tmpPrintOrderSum As Boolean
      ' An order sum is considered only on invoices with several orders, only for orders with more
      ' than one line or with a fee, and never for grouped-without-lines customers.
      If mOrders.Count > 1 AndAlso (mOrders(mCurrentOrder).OrderLines.Count > 1 OrElse mOrders(mCurrentOrder).InvoiceFeeAmount <> 0) AndAlso Not mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines Then
        ' At the last order of a customer run, the order sum is skipped when it equals the
        ' customer subtotal. For example, a customer whose only order totals 1,200 gets just the
        ' customer sum, not two identical sums.
        If mMultipleCustomers AndAlso (mCurrentOrder + 1 = mOrders.Count OrElse mOrders(mCurrentOrder + 1).Customer.ID <> mLastCustomerId) Then
          tmpPrintOrderSum = mSubTotal <> If(mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer.InvoiceWithVat, mOrders(mCurrentOrder).Amount, mOrders(mCurrentOrder).NetAmount)
        Else
          tmpPrintOrderSum = True
        End If
      Else
        tmpPrintOrderSum = False
      End If

      If tmpPrintOrderSum Then
        If PositionY + BldFont.GetHeight(e.Graphics) > BottomMargin Then Return True
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture) & " " & mOrders(mCurrentOrder).ID & ")", BldFont, Brushes.Black, New RectangleF(mAmountPos - 320, PositionY, 300, StdFont.GetHeight(e.Graphics)), Right)
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer.InvoiceWithVat Then
          e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).Amount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, BldFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, BldFont.GetHeight(e.Graphics)), Right)
        End If
        PositionY = CInt(PositionY + BldFont.GetHeight(e.Graphics))
      End If

      ' The customer sum prints after that customer's last consecutive order, or after the final
      ' order.
      If mMultipleCustomers AndAlso (mCurrentOrder + 1 = mOrders.Count OrElse mOrders(mCurrentOrder + 1).Customer.ID <> mLastCustomerId) Then
        If PositionY + BldFont.GetHeight(e.Graphics) > BottomMargin Then Return True
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture) & " " & mOrders(mCurrentOrder).Customer.CustomerNo & ")", BldFont, Brushes.Black, New RectangleF(mAmountPos - 320, PositionY, 300, StdFont.GetHeight(e.Graphics)), Right)
        ' mSubTotal holds the amounts added under each printed header since the customer heading
        ' reset it.
        e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mSubTotal).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, BldFont.GetHeight(e.Graphics)), Right)
        PositionY = CInt(PositionY + BldFont.GetHeight(e.Graphics))
      End If

      mCurrentOrder += 1
      mCurrentLine = 0

    End While

    ' The footnote is printed once after all orders. The flag is cleared only after the room check
    ' passes, so a page break leaves it pending for the next page.
    If mOfferPriceMarked Then
      If PositionY + InfoFont.GetHeight(e.Graphics) > BottomMargin Then Return True
      mOfferPriceMarked = False
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), InfoFont, Brushes.Black, 0, PositionY)
      PositionY = CInt(PositionY + InfoFont.GetHeight(e.Graphics))
    End If

    ' Returns False because every order has been printed, which tells the caller no further page
    ' is needed for this section.
    Return False
  End Function
End Class
