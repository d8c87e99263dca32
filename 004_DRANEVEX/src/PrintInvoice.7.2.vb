' Draws the order lines of one or more orders onto an invoice page and can be resumed across
' pages. The caller passes the current vertical position by reference. The function returns True
' when something did not fit, meaning another page is needed, and False once everything is
' printed. Progress is kept in class fields between calls: mCurrentOrder, mCurrentLine,
' mOrderLinePosition and mOrderLinePositionCounter, plus the header guards mLastHeaderOrderId,
' mInfoHeaderOrderId and mLastCustomerId. The next call therefore continues where the last one
' stopped. mSubTotal collects per-customer sums, and mOfferPriceMarked triggers a footnote after
' the last order.
Imports System.Globalization

Partial Public Class PrintInvoice

#Region "Print lines"

  ''' <summary>
  ''' Collects infomation about the order lines and calls methods to print the document.
  ''' File = Complete.mrt
  ''' </summary>
  Private Function mPrintOrderLines(ByRef PositionY As Integer,
                                    ByVal RightMargin As Integer,
                                    ByVal BottomMargin As Integer,
                                    ByVal e As System.Drawing.Printing.PrintPageEventArgs,
                                    ByVal Culture As CultureInfo _
                                   ) As Boolean
    ' Row height for an order line is the taller of the standard and line fonts. Columns drawn in
    ' different fonts on the same row then cannot overlap the next row.
    Dim LineHeight As Integer
    Dim LineSize As SizeF

    ' GetHeight returns a Single and is rounded to Integer here. For example, heights 14.6 and
    ' 15.2 give 15, because the larger line-font height wins.
    LineHeight = StdFont.GetHeight(e.Graphics)
    If LineFont.GetHeight(e.Graphics) > LineHeight Then
      LineHeight = CInt(LineFont.GetHeight(e.Graphics))
    End If
    ' The loop starts from the stored mCurrentOrder rather than zero. Every early Return True
    ' leaves the cursors in place so the next page resumes at the same order, line and part.
    Do While mCurrentOrder < mOrders.Count

      ' The order heading is drawn only at the start of an order, only when the invoice holds more
      ' than one order, and only once per order. mLastHeaderOrderId stops it being repeated after
      ' a page break that happens further down.
      If mCurrentLine = 0 AndAlso mOrders.Count > 1 AndAlso mLastHeaderOrderId <> mCurrentOrder Then
        If mMultipleCustomers AndAlso
           mLastCustomerId <> mOrders(mCurrentOrder).Customer.ID Then
          'Gör utskrift av kund
          If PositionY + 5 + (BldFont.GetHeight(e.Graphics) * 3) > BottomMargin Then
            ' Leaves room for the customer line plus the order heading (about three bold lines and
            ' the 5 pixel gap), so a customer name is not left alone at the bottom of a page.
            Return True
          End If

          e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderedBy", Culture) & " " & mOrders(mCurrentOrder).Customer.CustomerNo & " " & mOrders(mCurrentOrder).Customer.Name, BldFont, Brushes.Black, 0, PositionY)
          PositionY = CInt(PositionY + BldFont.GetHeight(e.Graphics))
          ' Recording the customer right after drawing keeps the customer line from being printed
          ' again if the order heading then forces a page break.
          mLastCustomerId = mOrders(mCurrentOrder).Customer.ID
          ' The subtotal starts again for each customer. It is added to further down and printed
          ' in the customer sum row.
          mSubTotal = 0
        End If
        'Gör utskrift av ordernummer och referens
        PositionY += 5
        ' Checks room for the order number line plus the small delivery line when a delivery name
        ' exists.
        If PositionY + BldFont.GetHeight(e.Graphics) + If(mOrders(mCurrentOrder).DeliveryName <> String.Empty,
                                                          SmlFont.GetHeight(e.Graphics), 0) > BottomMargin Then
          Return True
        End If

        ' The order number text is measured so the reference text can be placed to its right, 30
        ' pixels after it.
        Dim OrderNoString As String = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture) & " " & mOrders(mCurrentOrder).ID & " - " & mOrders(mCurrentOrder).OrderDate.ToString("d", Culture)
        Dim OrderWidth As Single
        OrderWidth = e.Graphics.MeasureString(OrderNoString, BldFont).Width
        ' Reference, your reference, project and our reference are joined with three spaces
        ' between them. Our reference is always appended, so RefString is never empty when it is
        ' measured.
        Dim RefString As String = String.Empty
        If mOrders(mCurrentOrder).Reference <> String.Empty Then
          If RefString <> String.Empty Then
            RefString = RefString & "   "
          End If
          RefString = RefString & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture) & ": " & mOrders(mCurrentOrder).Reference
        End If
        If mOrders(mCurrentOrder).YourRef <> String.Empty Then
          If RefString <> String.Empty Then
            RefString = RefString & "   "
          End If
          RefString = RefString & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", Culture) & ": " & mOrders(mCurrentOrder).YourRef
        End If
        ' Project details are added only when the order has a project (ID above zero) and the
        ' setup does not suppress project info.
        If mOrders(mCurrentOrder).Project.ID > 0 AndAlso
           Not mSetupPrinting.NoInvoiceProjectInfo Then
          If RefString <> String.Empty Then
            RefString = RefString & "   "
          End If
          RefString = RefString & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & mOrders(mCurrentOrder).Project.ProjectNo & " " & mOrders(mCurrentOrder).Project.Name & ", " & mOrders(mCurrentOrder).Project.Description
        End If
        If RefString <> String.Empty Then
          RefString = RefString & "   "
        End If
        RefString = RefString & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture) & ": " & mOrders(mCurrentOrder).Employee.Name

        If RefString <> String.Empty Then
          ' Wraps the references to the space between the order number and the amount column. For
          ' example, with mAmountPos 600 and OrderWidth 150 the wrap width is 600-20-150-30 = 400,
          ' and the height may span several lines.
          LineSize = e.Graphics.MeasureString(RefString, BldFont, CInt(mAmountPos - 20 - OrderWidth - 30))
          ' Repeats the fit test using the real wrapped height of the references, plus the
          ' optional delivery line.
          If PositionY + LineSize.Height + If(mOrders(mCurrentOrder).DeliveryName <> String.Empty,
                                              SmlFont.GetHeight(e.Graphics), 0) > BottomMargin Then
            Return True
          End If

          e.Graphics.DrawString(RefString, BldFont, Brushes.Black, New RectangleF(OrderWidth + 30, PositionY, LineSize.Width, LineSize.Height))
        End If

        e.Graphics.DrawString(OrderNoString, BldFont, Brushes.Black, 0, PositionY)
        ' When GetNotDecuctable returns a value, its Vat is added to net amounts in the totals
        ' below. When it returns Nothing, plain net amounts are used.
        Dim NetVatSpec = Classes.VatSpecification.GetNotDecuctable(mOrders(mCurrentOrder).VatSpecification)
        ' For customers invoiced without lines, the order total goes on the heading row in the
        ' amount column, because their lines are skipped further down.
        If mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines Then
          If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer().InvoiceWithVat Then
            If mSetup.AutomaticInvoiceFee Then
              ' With automatic invoice fees, the fee including its VAT is subtracted because the
              ' fee gets its own row. For example, amount 1250 with fee 50 at 25% gives 1250-62.5
              ' = 1187.50.
              e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).Amount - (mOrders(mCurrentOrder).InvoiceFeeAmount * (1 + (mOrders(mCurrentOrder).InvoiceFeeVat / 100)))).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
            Else
              e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).Amount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
            End If
          Else
            If NetVatSpec Is Nothing Then
              If mSetup.AutomaticInvoiceFee Then
                ' In the net case, the fee is subtracted without VAT to match the net amount.
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount - mOrders(mCurrentOrder).InvoiceFeeAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              Else
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              End If
            Else
              If mSetup.AutomaticInvoiceFee Then
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount + NetVatSpec.Vat - mOrders(mCurrentOrder).InvoiceFeeAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              Else
                e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount + NetVatSpec.Vat).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
              End If
            End If
          End If
        End If

        ' Moves down by the wrapped reference height when one was measured, otherwise by one bold
        ' line.
        If LineSize.IsEmpty Then
          PositionY = CInt(PositionY + BldFont.GetHeight(e.Graphics))
        Else
          PositionY = CInt(PositionY + LineSize.Height)
        End If

        ' The delivery line is built from the name, each non-empty address part, zip and city, and
        ' the delivery date. The date format comes from CustomFormats, with "d" passed as the
        ' third argument.
        If mOrders(mCurrentOrder).DeliveryName <> String.Empty Then
          Dim tmpString As String = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveredTo", Culture) & " " & mOrders(mCurrentOrder).DeliveryName
          If mOrders(mCurrentOrder).DeliveryAddress1 <> String.Empty Then
            tmpString = tmpString & ", " & mOrders(mCurrentOrder).DeliveryAddress1
          End If
          If mOrders(mCurrentOrder).DeliveryAddress2 <> String.Empty Then
            tmpString = tmpString & ", " & mOrders(mCurrentOrder).DeliveryAddress2
          End If
          If mOrders(mCurrentOrder).DeliveryZip <> String.Empty OrElse
             mOrders(mCurrentOrder).DeliveryCity <> String.Empty Then
            tmpString = tmpString & ", " & mOrders(mCurrentOrder).DeliveryZip & " " & mOrders(mCurrentOrder).DeliveryCity
          End If
          If mOrders(mCurrentOrder).DeliveryDate IsNot Nothing Then
            tmpString = tmpString & " (" & mOrders(mCurrentOrder).DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")) & ")"
          End If
          e.Graphics.DrawString(tmpString, SmlFont, Brushes.Black, 0, PositionY)
          PositionY = CInt(PositionY + SmlFont.GetHeight(e.Graphics))
        End If
        ' Marks this order's heading as done so a later resume on the same order skips the block.
        mLastHeaderOrderId = mCurrentOrder

        ' Adds to the customer subtotal on the same basis as the heading: the gross amount when
        ' invoicing with VAT, otherwise net, plus NetVatSpec.Vat when present.
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(mCurrentOrder).GetCustomer().InvoiceWithVat Then
          mSubTotal += mOrders(mCurrentOrder).Amount
        ElseIf NetVatSpec Is Nothing Then
          mSubTotal += mOrders(mCurrentOrder).NetAmount
        Else
          mSubTotal += mOrders(mCurrentOrder).NetAmount + NetVatSpec.Vat
        End If
      End If

      ' Order info is printed once per order, before its lines, and only when the order template
      ' enables it. mInfoHeaderOrderId prevents a reprint after a later page break.
      If mCurrentLine = 0 AndAlso mOrders(mCurrentOrder).Info <> String.Empty AndAlso mOrders(mCurrentOrder).OrderTemplate.PrintOrderInfoInvoice AndAlso mInfoHeaderOrderId <> mCurrentOrder Then
        If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then
          Return True
        End If

        Dim tmpString As String
        ' mOrderLinePositionCounter holds how many characters of Info were already printed on
        ' earlier pages. A non-zero value continues from that offset.
        If mOrderLinePositionCounter = 0 Then
          tmpString = mOrders(mCurrentOrder).Info
        Else
          tmpString = mOrders(mCurrentOrder).Info.Substring(mOrderLinePositionCounter)
        End If
        ' LineLimit lets only whole lines count as fitted. The tab stop is the width of seven
        ' zeros in the info font.
        Dim InfoFormat As New System.Drawing.StringFormat(Drawing.StringFormatFlags.LineLimit)
        InfoFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
        Dim Charactersfitted As Integer
        Dim LinesFilled As Integer
        ' The layout box runs from the description column to the amount column and down to the
        ' bottom margin. Charactersfitted reports how much of the text fits in it.
        Dim InfoSize As SizeF = e.Graphics.MeasureString(tmpString, InfoFont, New SizeF(CSng(mAmountPos - mDescriptionPos), CSng(BottomMargin - PositionY)), InfoFormat, Charactersfitted, LinesFilled)
        e.Graphics.DrawString(tmpString, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, PositionY), InfoSize), InfoFormat)

        ' If the text was cut, the offset is saved and a new page is requested. For example, 500
        ' characters with 320 fitted stores 320, and the next page prints Substring(320).
        If Charactersfitted < tmpString.Length Then
          mOrderLinePositionCounter += Charactersfitted
          Return True
        Else
          mOrderLinePositionCounter = 0
        End If
        PositionY = CInt(PositionY + InfoSize.Height)

        mInfoHeaderOrderId = mCurrentOrder
      End If

      ' When several orders are grouped for a customer invoiced without lines, this order's lines
      ' are skipped by moving mCurrentLine to the end. A single order still prints its lines.
      If mOrders.Count > 1 AndAlso mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines Then
        mCurrentLine = mOrders(mCurrentOrder).OrderLines.Count
      End If

      Do While mCurrentLine < mOrders(mCurrentOrder).OrderLines.Count

        ' Lines whose article is hidden on invoices are left out, but only when their net amount
        ' is zero.
        If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Article.HideOnInvoice AndAlso
           mOrders(mCurrentOrder).OrderLines(mCurrentLine).NetAmount = 0 Then
          'Do nothing
        Else
          ' Each order line prints in five parts: main row, project, serial numbers, gift card
          ' numbers and line info. mOrderLinePosition persists, so after a page break only the
          ' part that did not fit and the parts after it are printed.
          Do While mOrderLinePosition < 5
            Select Case mOrderLinePosition
              Case 0
                ' The description is wrapped to its column width. The row needs the larger of this
                ' height and LineHeight, so both are tested against the margin.
                LineSize = e.Graphics.MeasureString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Description, LineFont, CInt(mDescriptionWidth))
                If PositionY + LineHeight > BottomMargin OrElse
                   PositionY + LineSize.Height > BottomMargin Then
                  Return True
                End If

                ' Article numbers that are too long for their column are cut with an ellipsis
                ' instead of wrapping.
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).ArticleNo, LineFont, Brushes.Black, New RectangleF(mArticleNoPos, PositionY, mArticleNoWidth, LineFont.GetHeight(e.Graphics)), Ellipsis)
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Description, LineFont, Brushes.Black, New RectangleF(mDescriptionPos, PositionY, mDescriptionWidth, LineSize.Height), Ellipsis)
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Count.ToString("0.###", Culture), StdFont, Brushes.Black, New RectangleF(mCountPos, PositionY, mCountWidth, StdFont.GetHeight(e.Graphics)), Right)
                e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Article.Unit.Name, StdFont, Brushes.Black, New RectangleF(mUnitPos, PositionY, mUnitWidth, StdFont.GetHeight(e.Graphics)))
                ' The discount column appears only when it has width. A zero discount shows the
                ' configured placeholder, or nothing if that text is empty.
                If mDiscountWidth > 0 Then
                  If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Discount = 0 AndAlso
                    mSetupPrinting.InvoiceZeroDiscountString <> String.Empty Then

                    e.Graphics.DrawString(mSetupPrinting.InvoiceZeroDiscountString, StdFont, Brushes.Black, New RectangleF(mDiscountPos, PositionY, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)

                  ElseIf mOrders(mCurrentOrder).OrderLines(mCurrentLine).Discount <> 0 Then

                    ' The discount is shown with up to two decimals and a literal percent sign.
                    ' For example, 12.5 becomes "12.5%".
                    e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Discount.ToString("#.##'%'", Culture), StdFont, Brushes.Black, New RectangleF(mDiscountPos, PositionY, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)

                  End If
                End If
                ' Prices including VAT are shown when the setup or the customer asks for VAT
                ' invoices, and always for lines whose VAT base is contribution.
                If mSetupPrinting.InvoiceWithVat OrElse
                   mOrders(mCurrentOrder).GetCustomer().InvoiceWithVat OrElse
                   mOrders(mCurrentOrder).OrderLines(mCurrentLine).VatBase = VatBase.Contribution Then
                  'Show prices including vat
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Price).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, PositionY, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).Amount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
                Else
                  'Do not show prices including vat
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).NetPrice).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, PositionY, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
                  e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).OrderLines(mCurrentLine).NetAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, PositionY, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
                End If
                ' The VAT column is filled only when it has a position. Contribution lines show a
                ' dash instead of a percentage.
                If mVatPos > 0 Then
                  'Do not print VAT% if it is the contributing part
                  If mOrders(mCurrentOrder).OrderLines(mCurrentLine).VatBase = VatBase.Contribution Then
                    e.Graphics.DrawString("-", StdFont, Brushes.Black, New RectangleF(mVatPos, PositionY, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
                  Else
                    ' The VAT percentage is formatted as a whole number.
                    e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).VatPercentage.ToString("0"), StdFont, Brushes.Black, New RectangleF(mVatPos, PositionY, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
                  End If
                End If
                ' Offer prices get an asterisk just right of the price column. The flag makes the
                ' explanatory footnote print after the last order.
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).GetPriceType() = OLPriceType.Offer Then
                  e.Graphics.DrawString("*", StdFont, Brushes.Black, mPricePos + mPriceWidth, PositionY)
                  mOfferPriceMarked = True
                End If
                ' Moves down by whichever is taller: the wrapped description or the standard row
                ' height.
                If LineSize.Height > LineHeight Then
                  PositionY = CInt(PositionY + LineSize.Height)
                Else
                  PositionY += LineHeight
                End If

              Case 1
                ' The project line for an order line is shown only when the line's project differs
                ' from the order's own project.
                If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then
                  Return True
                End If

                If mOrders(mCurrentOrder).Project.ID <> mOrders(mCurrentOrder).OrderLines(mCurrentLine).Project.ID AndAlso
                   Not mSetupPrinting.NoInvoiceProjectInfo Then
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & mOrders(mCurrentOrder).OrderLines(mCurrentLine).Project.ProjectNo & " " & mOrders(mCurrentOrder).OrderLines(mCurrentLine).Project.Name, StdFont, Brushes.Black, New RectangleF(mDescriptionPos, PositionY, mDescriptionWidth, StdFont.GetHeight(e.Graphics)))
                  PositionY = CInt(PositionY + StdFont.GetHeight(e.Graphics))
                End If

              Case 2
                'Print SerialNumbers
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).SerialNumbers.Count > 0 Then
                  If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then
                    Return True
                  End If
                  e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture), StdFont, Brushes.Black, mDescriptionPos, PositionY)
                  Do While mOrderLinePositionCounter < mOrders(mCurrentOrder).OrderLines(mCurrentLine).SerialNumbers.Count
                    If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then
                      Return True
                    End If
                    e.Graphics.DrawString(mOrders(mCurrentOrder).OrderLines(mCurrentLine).SerialNumbers(mOrderLinePositionCounter).lv, StdFont, Brushes.Black, New RectangleF(CSng(mDescriptionPos + mSerialNoTextWidth + 10), PositionY, mDescriptionWidth - mSerialNoTextWidth, StdFont.GetHeight(e.Graphics)))
                    ' PositionY is an Integer, so adding the Single font height rounds the result
                    ' each time.
                    PositionY += StdFont.GetHeight(e.Graphics)
                    mOrderLinePositionCounter += 1
                  Loop
                  ' Resets the shared counter so the following parts start from their beginning.
                  mOrderLinePositionCounter = 0
                End If

              Case 3
                'Print GiftCard no if Giftcard is found on line
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Article.ID = mSetup.CentralizedGiftCardId Then
                  Dim lvl As List(Of String) = (ExternalReferences.GetMultipleReference(DB.ReferenceType.CentralizedGiftCardNo, mOrders(mCurrentOrder).OrderLines(mCurrentLine).ID))
                  Do While mOrderLinePositionCounter < lvl.Count
                    If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then
                      Return True
                    End If
                    e.Graphics.DrawString(lvl(mOrderLinePositionCounter), StdFont, Brushes.Black, New RectangleF(CSng(mDescriptionPos + mSerialNoTextWidth + 10), PositionY, mDescriptionWidth - mSerialNoTextWidth, StdFont.GetHeight(e.Graphics)))
                    PositionY += StdFont.GetHeight(e.Graphics)
                    mOrderLinePositionCounter += 1
                  Loop
                  mOrderLinePositionCounter = 0
                End If

              Case 4
                'Print orderLineInfo
                If mOrders(mCurrentOrder).OrderLines(mCurrentLine).Info <> String.Empty Then
                  Dim tmpString As String
                  If mOrderLinePositionCounter = 0 Then
                    tmpString = mOrders(mCurrentOrder).OrderLines(mCurrentLine).Info
                  Else
                    tmpString = mOrders(mCurrentOrder).OrderLines(mCurrentLine).Info.Substring(mOrderLinePositionCounter)
                  End If
                  Dim InfoFormat As New System.Drawing.StringFormat(Drawing.StringFormatFlags.LineLimit)
                  InfoFormat.SetTabStops(0, New Single() {e.Graphics.MeasureString("0000000", InfoFont).Width})
                  Dim Charactersfitted As Integer
                  Dim LinesFilled As Integer
                  ' Line info wraps from the description column to the end of the count column, a
                  ' narrower area than the order info uses.
                  Dim InfoSize As SizeF = e.Graphics.MeasureString(tmpString, InfoFont, New SizeF(CSng((mCountPos + mCountWidth) - mDescriptionPos), CSng(BottomMargin - PositionY)), InfoFormat, Charactersfitted, LinesFilled)
                  e.Graphics.DrawString(tmpString, InfoFont, Brushes.Black, New RectangleF(New PointF(mDescriptionPos, PositionY), InfoSize), InfoFormat)

                  ' Works the same as the order info above. The unprinted remainder is resumed by
                  ' character offset on the next page.
                  If Charactersfitted < tmpString.Length Then
                    mOrderLinePositionCounter += Charactersfitted
                    Return True
                  Else
                    mOrderLinePositionCounter = 0
                  End If
                  PositionY = CInt(PositionY + InfoSize.Height)
                End If
            End Select

            ' Moves to the next part. After part 4 the counter reaches 5 and the inner loop ends.
            mOrderLinePosition += 1
          Loop
        End If

        ' Moves to the next line and restarts it at part 0.
        mCurrentLine += 1
        mOrderLinePosition = 0
      Loop

      ' The invoice fee row prints for a single order, for customers not grouped without lines, or
      ' when automatic fees apply. The last case matches the fee that was subtracted from the
      ' heading amount.
      If mOrders(mCurrentOrder).InvoiceFeeAmount <> 0 Then
        If mOrders.Count = 1 OrElse
          Not mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines OrElse mSetup.AutomaticInvoiceFee Then

          If PositionY + StdFont.GetHeight(e.Graphics) > BottomMargin Then
            Return True
          End If

          ' The label is right-aligned in a 300 pixel box ending 20 pixels before the amount
          ' column. The amount box is widened 30 pixels to the left.
          e.Graphics.DrawString(mSetupPrinting.InvoiceFeeName, StdFont, Brushes.Black, New RectangleF(mAmountPos - 320, PositionY, 300, StdFont.GetHeight(e.Graphics)), Right)
          If mSetupPrinting.InvoiceWithVat OrElse
            mOrders(mCurrentOrder).GetCustomer().InvoiceWithVat Then
            ' The gross fee adds its own VAT. For example, 50 at 25% prints 62.50.
            e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).InvoiceFeeAmount * (1 + (mOrders(mCurrentOrder).InvoiceFeeVat / 100))).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, StdFont.GetHeight(e.Graphics)), Right)
          Else
            e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).InvoiceFeeAmount).ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, StdFont.GetHeight(e.Graphics)), Right)
          End If
          PositionY = PositionY + StdFont.GetHeight(e.Graphics)
        End If
      End If

      ' The per-order sum needs several orders, more than one line or a fee, and a customer not
      ' grouped without lines. It also needs one of three cases: a single-customer invoice, a next
      ' order for the same customer, or a subtotal that differs from this order's total. This
      ' avoids a per-order sum that would repeat the customer sum directly below it.
      If mOrders.Count > 1 AndAlso
         (CBool(mOrders(mCurrentOrder).OrderLines.Count > 1) OrElse
          mOrders(mCurrentOrder).InvoiceFeeAmount <> 0) AndAlso
         Not mOrders(mCurrentOrder).Customer.GroupInvoiceWithoutLines AndAlso
         (Not mMultipleCustomers OrElse
          mCurrentOrder + 1 <> mOrders.Count AndAlso
          mOrders(mCurrentOrder + 1).Customer.ID = mLastCustomerId OrElse
          mSubTotal <> If(mSetupPrinting.InvoiceWithVat OrElse
                          mOrders(mCurrentOrder).GetCustomer().InvoiceWithVat,
                          mOrders(mCurrentOrder).Amount,
                          mOrders(mCurrentOrder).NetAmount)) Then
        If PositionY + BldFont.GetHeight(e.Graphics) > BottomMargin Then
          Return True
        End If
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture) & " " & mOrders(mCurrentOrder).ID & ")", BldFont, Brushes.Black, New RectangleF(mAmountPos - 320, PositionY, 300, StdFont.GetHeight(e.Graphics)), Right)
        If mSetupPrinting.InvoiceWithVat OrElse
          mOrders(mCurrentOrder).GetCustomer().InvoiceWithVat Then
          e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).Amount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, BldFont.GetHeight(e.Graphics)), Right)
        Else
          e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mOrders(mCurrentOrder).NetAmount).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, BldFont.GetHeight(e.Graphics)), Right)
        End If
        PositionY = PositionY + BldFont.GetHeight(e.Graphics)
      End If

      ' The customer sum prints after the last order of a customer, whether that is the end of the
      ' list or the next order belongs to another customer. It shows the accumulated mSubTotal.
      If mMultipleCustomers AndAlso
         (mCurrentOrder + 1 = mOrders.Count OrElse
          mOrders(mCurrentOrder + 1).Customer.ID <> mLastCustomerId) Then
        If PositionY + BldFont.GetHeight(e.Graphics) > BottomMargin Then
          Return True
        End If
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Sum", Culture) & " (" & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture) & " " & mOrders(mCurrentOrder).Customer.CustomerNo & ")", BldFont, Brushes.Black, New RectangleF(mAmountPos - 320, PositionY, 300, StdFont.GetHeight(e.Graphics)), Right)
        e.Graphics.DrawString(mOrders(mCurrentOrder).GetCurrencyValue(mSubTotal).ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(mAmountPos - 30, PositionY, mAmountWidth + 30, BldFont.GetHeight(e.Graphics)), Right)
        PositionY = PositionY + BldFont.GetHeight(e.Graphics)
      End If
      ' Moves to the next order. Its line index starts at zero so its heading block can run.
      mCurrentOrder += 1
      mCurrentLine = 0
    Loop
    ' The offer price footnote prints once, after all orders. The flag is cleared before drawing
    ' so it is not repeated.
    If mOfferPriceMarked Then
      If PositionY + InfoFont.GetHeight(e.Graphics) > BottomMargin Then
        Return True
      End If
      mOfferPriceMarked = False
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OfferPriceMark", mCulture), InfoFont, Brushes.Black, 0, PositionY)
      PositionY = PositionY + InfoFont.GetHeight(e.Graphics)
    End If
    ' False tells the caller that every order, line and footnote has been printed.
    Return False
  End Function

#End Region

End Class
