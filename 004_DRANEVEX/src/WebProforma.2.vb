' Prints a pro forma invoice for a web order shipment on a given or configured printer. The shared
' Print method builds a private PrintDocument subclass and calls Print on it. That raises
' OnBeginPrint once, then OnPrintPage once per page until HasMorePages is False. The first page
' call measures every shipment line with a nonzero count to size the table columns, and later
' pages reuse those widths and positions from fields. Each page redraws the company header,
' delivery address and column headings, then prints rows from mCurrentPos onward, adding each
' row's amount to a running total that the last page prints.
Imports System.Drawing.Printing
Imports PELLANOR
Imports JSWC.Setup

Public Class WebProforma

  ''' <summary>
  ''' The document is built outside the Try, so an invalid printer raises the constructor's
  ''' WarningException unwrapped. Only failures during printing get the Norwegian-language wrapper,
  ''' with the original message and inner exception kept.
  ''' </summary>
  Public Shared Sub Print(orderShipment As OrderShipment, printer As String)
    Dim pd As New WebProformaPrintDocument(printer, orderShipment)

    Try
      pd.Print()

    Catch ex As System.Exception
      Throw New System.ComponentModel.WarningException("Kunne ikke skrive ut proformafaktura." & vbCrLf & "(" & ex.Message & ")", ex)
    End Try

  End Sub

  ''' <summary>
  ''' Holds all layout state in fields, because OnPrintPage is called once per page and must resume
  ''' where the previous page stopped.
  ''' </summary>
  Private Class WebProformaPrintDocument
    Inherits PrintDocument

    Private mOrderShipment As OrderShipment
    ''' <summary>
    ''' Index into OrderShipmentLines of the next row to print; it carries over from one page to the
    ''' next.
    ''' </summary>
    Private mCurrentPos As Integer
    Private mCurrentPageNo As Integer
    Private mTotalAmount As Decimal
    Private mSetup As Setup
    Private mStdFont As Font
    Private mBldFont As Font
    Private mLrgFont As Font
    Private mCenter As StringFormat
    Private mRight As StringFormat
    Private mEllipsis As StringFormat
    ''' <summary>
    ''' Column widths and x positions. They stay zero until the first OnPrintPage call fills them,
    ''' and OnBeginPrint does not reset them, so a second Print on the same instance reuses the
    ''' first layout.
    ''' </summary>
    Private mArticleNoWidth As Single
    Private mGtinWith As Single
    Private mGtinPos As Single
    Private mDescriptionWidth As Single
    Private mCountWidth As Single
    Private mPriceWidth As Single
    Private mAmountWidth As Single
    Private mLocationPos As Single
    Private mArticleNoPos As Single
    Private mDescriptionPos As Single
    Private mCountPos As Single
    Private mPricePos As Single
    Private mAmountPos As Single
    Private mCountryWidth As Single
    Private mCountryPos As Single
    ''' <summary>
    ''' Distinct origin country codes of the printed lines. It decides whether an Origin column is
    ''' drawn or a single origin goes in the footer.
    ''' </summary>
    Private mCountries As New HashSet(Of String)

    Public Sub New(printer As String, orderShipment As OrderShipment)
      If mSetup Is Nothing Then
        mSetup = New Setup
      End If

      ' An explicit printer name wins. Otherwise the setup printer is used, and if neither
      ' applies, PrinterSettings keeps the system default printer.
      If printer <> String.Empty Then
        PrinterSettings.PrinterName = printer
      ElseIf mSetup.PickingListPrinter <> String.Empty Then
        PrinterSettings.PrinterName = mSetup.Printer
      End If

      ' This check runs before any fonts are created, so a bad printer name fails construction at
      ' once.
      If PrinterSettings.IsValid Then
        'OK
      Else
        Throw New System.ComponentModel.WarningException("Ugyldig skriver:" & PrinterSettings.PrinterName)
      End If

      ' If Calibri is not installed, GDI+ substitutes another family and Name no longer matches.
      ' The code then falls back to Arial one point smaller. The same check repeats for the bold
      ' and large fonts.
      mStdFont = New Font("Calibri", 11, FontStyle.Regular)
      If mStdFont.Name <> "Calibri" Then
        mStdFont = New Font("Arial", 10, FontStyle.Regular)
      End If

      mBldFont = New Font("Calibri", 11, FontStyle.Bold)
      If mBldFont.Name <> "Calibri" Then
        mBldFont = New Font("Arial", 10, FontStyle.Bold)
      End If

      mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
      If mLrgFont.Name <> "Calibri" Then
        mLrgFont = New Font("Arial", 15, FontStyle.Regular)
      End If

      mCenter = New StringFormat
      mCenter.Alignment = StringAlignment.Center
      ' Centered header lines are kept on one line. The right-aligned format below uses flags 0,
      ' so numbers may wrap.
      mCenter.FormatFlags = StringFormatFlags.NoWrap

      mRight = New StringFormat
      mRight.Alignment = StringAlignment.Far
      mRight.FormatFlags = 0

      mEllipsis = New StringFormat
      ' Long article names and order info are cut with an ellipsis inside their rectangle rather
      ' than overflowing into the next column.
      mEllipsis.Trimming = StringTrimming.EllipsisCharacter

      mOrderShipment = orderShipment
    End Sub

    ''' <summary>
    ''' Resets page count, row index and total so each print run starts from the first line. Without
    ''' this, a reprint would start past the end and print no rows.
    ''' </summary>
    Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
      mCurrentPageNo = 0
      mCurrentPos = 0
      mTotalAmount = 0
    End Sub

    Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
      Dim img As Image
      Dim imgX As Integer
      Dim imgY As Integer
      Dim marginLeft As Integer
      Dim marginRight As Integer
      Dim marginTop As Integer
      Dim marginBottom As Single
      Dim descriptionSizeF As SizeF
      Dim s As String
      Dim s1 As String
      Dim sizeF As SizeF
      Dim singleValue As Single

      mCurrentPageNo += 1
      marginLeft = 0
      ' Coordinates start at 0 within the printable area. The width is truncated to Integer and
      ' serves as the right edge for right-aligned columns.
      marginRight = e.PageSettings.PrintableArea.Width
      marginTop = 0
      marginBottom = e.PageSettings.PrintableArea.Height
      ' Column sizing runs only on the first page. Each width starts at its bold heading width and
      ' grows to the widest cell among lines with a nonzero count.
      If mArticleNoWidth = 0 Then
        sizeF = e.Graphics.MeasureString("Article no", mBldFont)
        mArticleNoWidth = sizeF.Width
        sizeF = e.Graphics.MeasureString("Article name", mBldFont)
        mDescriptionWidth = sizeF.Width
        sizeF = e.Graphics.MeasureString("Count", mBldFont)
        mCountWidth = sizeF.Width
        sizeF = e.Graphics.MeasureString("Price", mBldFont)
        mPriceWidth = sizeF.Width
        sizeF = e.Graphics.MeasureString("Amount", mBldFont)
        mAmountWidth = sizeF.Width
        sizeF = e.Graphics.MeasureString("Origin", mBldFont)
        mCountryWidth = sizeF.Width
        For Each orderShipmentLine In mOrderShipment.OrderShipmentLines
          If orderShipmentLine.Count > 0 Then
            sizeF = e.Graphics.MeasureString(orderShipmentLine.OrderLine.Article.ArticleNo, mStdFont)
            singleValue = sizeF.Width
            If singleValue > mArticleNoWidth Then
              mArticleNoWidth = singleValue
            End If
            s = orderShipmentLine.OrderLine.SizeColor.EanNoString
            If String.IsNullOrEmpty(s) Then
              s = orderShipmentLine.OrderLine.Article.FirstEanNo
            End If
            If PELLANOR.Ean.IsGTIN13(s) Then
              ' GTIN-13 codes are shown grouped 1-6-6. For example, 7012345678901 is measured as
              ' "7 012345 678901". Other non-empty codes are measured as they are.
              sizeF = e.Graphics.MeasureString(String.Format("{0} {1} {2}", s.Substring(0, 1), s.Substring(1, 6), s.Substring(7, 6)), mStdFont)
              singleValue = sizeF.Width
              If singleValue > mGtinWith Then
                mGtinWith = singleValue
              End If
            ElseIf s.Length > 0 Then
              sizeF = e.Graphics.MeasureString(s, mStdFont)
              singleValue = sizeF.Width
              If singleValue > mGtinWith Then
                mGtinWith = singleValue
              End If
            End If
            sizeF = e.Graphics.MeasureString(orderShipmentLine.OrderLine.Article.Name, mStdFont)
            singleValue = sizeF.Width
            If singleValue > mDescriptionWidth Then
              mDescriptionWidth = singleValue
            End If
            ' "0.#" shows at most one decimal, so 2 prints as "2" and 2.5 as "2.5".
            sizeF = e.Graphics.MeasureString(orderShipmentLine.Count.ToString("0.#"), mStdFont)
            singleValue = sizeF.Width
            If singleValue > mCountWidth Then
              mCountWidth = singleValue
            End If
            sizeF = e.Graphics.MeasureString(orderShipmentLine.OrderLine.DiscountedNetPrice.ToString("n"), mStdFont)
            singleValue = sizeF.Width
            If singleValue > mPriceWidth Then
              mPriceWidth = singleValue
            End If
            ' A line amount is count times discounted net price. For example, 3 × 12.50 gives
            ' 37.50, formatted "n" with group separators and two decimals.
            sizeF = e.Graphics.MeasureString(CDec(orderShipmentLine.Count * orderShipmentLine.OrderLine.DiscountedNetPrice).ToString("n"), mStdFont)
            singleValue = sizeF.Width
            If singleValue > mAmountWidth Then
              mAmountWidth = singleValue
            End If
            mCountries.Add(orderShipmentLine.OrderLine.Article.Manufacturer.Country.Alpha2)
          End If
        Next
        ' The barcode column exists only when at least one line has a code. Only then does its
        ' heading width count.
        If mGtinWith > 0 Then
          sizeF = e.Graphics.MeasureString("Barcode", mBldFont)
          singleValue = sizeF.Width
          If singleValue > mGtinWith Then
            mGtinWith = singleValue
          End If
        End If
        ' Columns are laid out from the right edge with 10-unit gaps. With a right edge of 780,
        ' amount width 60, price width 50 and count width 40: amount starts at 720, price at 660
        ' and count at 610.
        mAmountPos = marginRight - mAmountWidth
        mPricePos = mAmountPos - 10 - mPriceWidth
        mCountPos = mPricePos - 10 - mCountWidth
        mArticleNoPos = 0
        ' Article number sits at 0, then the optional barcode column. Description starts 10 units
        ' after whichever column comes last.
        If mGtinWith > 0 Then
          mGtinPos = mArticleNoPos + mArticleNoWidth + 10
          mDescriptionPos = mGtinPos + mGtinWith + 10
        Else
          mDescriptionPos = mArticleNoPos + mArticleNoWidth + 10
        End If
        ' An Origin column is placed left of Count only when lines come from more than one
        ' country. Otherwise mCountryPos stays 0, which the drawing code tests. The description
        ' width measured above is replaced by all space left between its start and the next
        ' column.
        If mCountries.Count > 1 Then
          mCountryPos = mCountPos - 10 - mCountryWidth
          mDescriptionWidth = mCountryPos - mDescriptionPos - 10
        Else
          mDescriptionWidth = mCountPos - mDescriptionPos - 10
        End If
      End If
      img = mSetup.Logo
      imgY = 80
      If img IsNot Nothing Then
        ' The logo is scaled to 80 units high. If that makes it wider than 280, it is refit to 260
        ' wide. For example, a 400×100 logo gives 320 wide, which becomes 260 wide and 65 high.
        imgX = imgY * img.Width / img.Height
        If imgX > 280 Then
          imgX = 260
          imgY = imgX * img.Height / img.Width
        End If
        e.Graphics.DrawImage(img, New RectangleF(marginLeft, marginTop, imgX, imgY))
      End If
      e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black, New RectangleF(marginLeft, marginTop, marginRight, mStdFont.GetHeight(e.Graphics)), mCenter)
      marginTop += mStdFont.GetHeight(e.Graphics)
      e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mStdFont, Brushes.Black, New RectangleF(marginLeft, marginTop, marginRight, mStdFont.GetHeight(e.Graphics)), mCenter)
      marginTop += mStdFont.GetHeight(e.Graphics)
      ' Phone and fax are joined on one line when both exist. If neither is set, s stays Nothing
      ' and an empty line is still reserved.
      s = Nothing
      If Not String.IsNullOrEmpty(mSetup.Telephone) Then
        s = "Phone: " & mSetup.Telephone
      End If
      If Not String.IsNullOrEmpty(mSetup.Telefax) Then
        If String.IsNullOrEmpty(s) Then
          s = "Fax: " & mSetup.Telefax
        Else
          s &= "  Fax: " & mSetup.Telefax
        End If
      End If
      e.Graphics.DrawString(s, mStdFont, Brushes.Black, New RectangleF(marginLeft, marginTop, marginRight, mStdFont.GetHeight(e.Graphics)), mCenter)
      marginTop += mStdFont.GetHeight(e.Graphics)
      e.Graphics.DrawString("Company no: " & mSetup.CompanyNo, mStdFont, Brushes.Black, New RectangleF(marginLeft, marginTop, marginRight, mStdFont.GetHeight(e.Graphics)), mCenter)
      marginTop += mStdFont.GetHeight(e.Graphics)
      ' The separator goes below whichever is lower, the four centered company lines or the logo
      ' plus 10.
      If imgY + 10 > marginTop Then
        marginTop = imgY + 10
      End If
      e.Graphics.DrawLine(Pens.Black, marginLeft, marginTop, marginRight, marginTop)
      marginTop += 1
      ' marginTop is not advanced here. The three title lines are centered across the same
      ' vertical band where the delivery address is drawn at the left and the date and time near
      ' the right.
      e.Graphics.DrawString("Pro forma invoice", mLrgFont, Brushes.Black, New RectangleF(marginLeft, marginTop, marginRight, mLrgFont.GetHeight(e.Graphics)), mCenter)
      e.Graphics.DrawString("WEB order no. " & mOrderShipment.Order.ID, mLrgFont, Brushes.Black, New RectangleF(marginLeft, marginTop + mLrgFont.GetHeight(e.Graphics), marginRight, mLrgFont.GetHeight(e.Graphics)), mCenter)
      e.Graphics.DrawString("No charge. Value for customs purposes only.", mBldFont, Brushes.Black, New RectangleF(marginLeft, marginTop + mLrgFont.GetHeight(e.Graphics) + mLrgFont.GetHeight(e.Graphics), marginRight, mBldFont.GetHeight(e.Graphics)), mCenter)

      e.Graphics.DrawString(mOrderShipment.Order.DeliveryName, mStdFont, Brushes.Black, 10, marginTop)
      e.Graphics.DrawString(Now.ToShortDateString, mStdFont, Brushes.Black, marginRight - 80, marginTop)
      marginTop += mStdFont.GetHeight(e.Graphics)
      e.Graphics.DrawString(mOrderShipment.Order.DeliveryAddress1, mStdFont, Brushes.Black, 10, marginTop)
      e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, Brushes.Black, marginRight - 80, marginTop)
      marginTop += mStdFont.GetHeight(e.Graphics)
      ' imgY is reused to remember the y of the third address line. The page number is drawn there
      ' at the end of the page.
      imgY = marginTop
      e.Graphics.DrawString(mOrderShipment.Order.DeliveryAddress2, mStdFont, Brushes.Black, 10, marginTop)
      marginTop += mStdFont.GetHeight(e.Graphics)
      e.Graphics.DrawString(mOrderShipment.Order.DeliveryZip & " " & mOrderShipment.Order.DeliveryCity, mStdFont, Brushes.Black, 10, marginTop)
      marginTop += mStdFont.GetHeight(e.Graphics) + 3
      If mOrderShipment.Order.DeliveryPhone <> String.Empty Then
        e.Graphics.DrawString("Phone " & mOrderShipment.Order.DeliveryPhone, mStdFont, Brushes.Black, 10, marginTop)
        marginTop += mStdFont.GetHeight(e.Graphics)
      End If

      ' Shipping method is printed only for an ID above 0.
      If mOrderShipment.Order.ShippingMethod.ID > 0 Then
        e.Graphics.DrawString("Deliverymethod: " & mOrderShipment.Order.ShippingMethod.Name, mStdFont, Brushes.Black, 10, marginTop)
        marginTop += mStdFont.GetHeight(e.Graphics)
      End If

      marginTop += 7
      e.Graphics.DrawLine(Pens.Black, marginLeft, marginTop, marginRight, marginTop)
      marginTop += 3
      e.Graphics.DrawString("Article no", mBldFont, Brushes.Black, New RectangleF(mArticleNoPos, marginTop, mArticleNoWidth, mBldFont.GetHeight(e.Graphics)))
      If mGtinWith > 0 Then
        e.Graphics.DrawString("Barcode", mBldFont, Brushes.Black, New RectangleF(mGtinPos, marginTop, mGtinWith, mBldFont.GetHeight(e.Graphics)))
      End If
      e.Graphics.DrawString("Article name", mBldFont, Brushes.Black, New RectangleF(mDescriptionPos, marginTop, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)), mEllipsis)
      ' Tests the position set during sizing. Zero means a single origin country, so there is no
      ' column.
      If mCountryPos > 0 Then
        e.Graphics.DrawString("Origin", mBldFont, Brushes.Black, New RectangleF(mCountryPos, marginTop, mCountryWidth, mBldFont.GetHeight(e.Graphics)), mRight)
      End If
      e.Graphics.DrawString("Count", mBldFont, Brushes.Black, New RectangleF(mCountPos, marginTop, mCountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
      e.Graphics.DrawString("Price", mBldFont, Brushes.Black, New RectangleF(mPricePos, marginTop, mPriceWidth, mBldFont.GetHeight(e.Graphics)), mRight)
      e.Graphics.DrawString("Amount", mBldFont, Brushes.Black, New RectangleF(mAmountPos, marginTop, mAmountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
      marginTop += mBldFont.GetHeight(e.Graphics)
      e.Graphics.DrawLine(Pens.Black, marginLeft, marginTop, marginRight, marginTop)
      marginTop += 5
      ' Free-text order info appears only on the first page. It is wrapped to the description
      ' column width.
      If mCurrentPageNo = 1 AndAlso mOrderShipment.Order.Info <> String.Empty Then
        descriptionSizeF = e.Graphics.MeasureString(mOrderShipment.Order.Info, mStdFont, mDescriptionWidth)
        e.Graphics.DrawString(mOrderShipment.Order.Info, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, marginTop, descriptionSizeF.Width, descriptionSizeF.Height), mEllipsis)
        marginTop += descriptionSizeF.Height + 10
      End If
      ' Continues from the row where the previous page stopped. Lines with a zero count are
      ' skipped and produce no row.
      Do Until mCurrentPos >= mOrderShipment.OrderShipmentLines.Count
        If mOrderShipment.OrderShipmentLines(mCurrentPos).Count = 0 Then
          mCurrentPos += 1
        Else
          ' Row height is the wrapped description height, but never less than one bold line. The
          ' other cells use a single line height.
          descriptionSizeF = e.Graphics.MeasureString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Description, mStdFont, mDescriptionWidth)
          If mBldFont.GetHeight(e.Graphics) > descriptionSizeF.Height Then
            descriptionSizeF.Height = mBldFont.GetHeight(e.Graphics)
          End If
          ' A row that does not fit stops the page. mCurrentPos is left unchanged, so the same row
          ' starts the next page.
          If marginTop + descriptionSizeF.Height >= marginBottom Then
            Exit Do
          Else
            ' Shading depends on the index in the full list, including skipped lines. Odd indices
            ' get a gray background.
            If mCurrentPos Mod 2 = 0 Then
            Else
              e.Graphics.FillRectangle(Brushes.Gainsboro, 0, marginTop, marginRight, descriptionSizeF.Height)
            End If
            e.Graphics.DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.ArticleNo, mStdFont, Brushes.Black, New RectangleF(mArticleNoPos, marginTop, mArticleNoWidth, mStdFont.GetHeight(e.Graphics)))
            If mGtinWith > 0 Then
              s1 = mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.SizeColor.EanNoString
              If String.IsNullOrEmpty(s1) Then
                s1 = mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Article.FirstEanNo
              End If
              If PELLANOR.Ean.IsGTIN13(s1) Then
                e.Graphics.DrawString(String.Format("{0} {1} {2}", s1.Substring(0, 1), s1.Substring(1, 6), s1.Substring(7, 6)), mStdFont, Brushes.Black, New RectangleF(mGtinPos, marginTop, mGtinWith, mStdFont.GetHeight(e.Graphics)))
              ElseIf s1.Length > 0 Then
                e.Graphics.DrawString(s1, mStdFont, Brushes.Black, New RectangleF(mGtinPos, marginTop, mGtinWith, mStdFont.GetHeight(e.Graphics)))
              End If
            End If
            e.Graphics.DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Description, mStdFont, Brushes.Black, New RectangleF(mDescriptionPos, marginTop, mDescriptionWidth, descriptionSizeF.Height), mEllipsis)
            If mCountryPos > 0 Then
              e.Graphics.DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.Article.Manufacturer.Country.Alpha2, mStdFont, Brushes.Black, New RectangleF(mCountryPos, marginTop, mCountryWidth, mStdFont.GetHeight(e.Graphics)), mRight)
            End If
            e.Graphics.DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).Count.ToString("0.#"), mStdFont, Brushes.Black, New RectangleF(mCountPos, marginTop, mCountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString(mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.DiscountedNetPrice.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mPricePos, marginTop, mPriceWidth, mStdFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString(CDec(mOrderShipment.OrderShipmentLines(mCurrentPos).Count * mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.DiscountedNetPrice).ToString("n"), mStdFont, Brushes.Black, New RectangleF(mAmountPos, marginTop, mAmountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
            ' The total accumulates only as rows are drawn, so it covers exactly the printed
            ' lines.
            mTotalAmount += mOrderShipment.OrderShipmentLines(mCurrentPos).Count * mOrderShipment.OrderShipmentLines(mCurrentPos).OrderLine.DiscountedNetPrice
            marginTop += descriptionSizeF.Height + 5
            mCurrentPos += 1
          End If
        End If
      Loop
      e.Graphics.DrawLine(Pens.Black, marginLeft, marginTop, marginRight, marginTop)
      marginTop += 5
      ' After the last row, the total is printed if one bold line fits. The page then shows "Page
      ' n of n", since only the last page knows the count. If the total does not fit, another page
      ' is requested. Its row loop does nothing, and that page prints the total.
      If mCurrentPos >= mOrderShipment.OrderShipmentLines.Count Then
        If marginTop + mBldFont.GetHeight(e.Graphics) < marginBottom Then
          e.Graphics.DrawString("Page " & mCurrentPageNo & " of " & mCurrentPageNo, mStdFont, Brushes.Black, marginRight - 80, imgY)
          e.HasMorePages = False
          e.Graphics.DrawString("Total amount NOK: " & mTotalAmount.ToString("n"), mBldFont, Brushes.Black, New RectangleF(mDescriptionPos, marginTop, marginRight - mDescriptionPos, mBldFont.GetHeight(e.Graphics)), mRight)
          If mCountries.Count = 1 Then
            e.Graphics.DrawString("Origin: " & mCountries.First, mBldFont, Brushes.Black, 0, marginTop)
          End If
        Else
          e.HasMorePages = True
        End If
      Else
        ' Pages that end mid-list show only their own number.
        e.Graphics.DrawString("Page " & mCurrentPageNo, mStdFont, Brushes.Black, marginRight - 80, imgY)
        e.HasMorePages = True
      End If

    End Sub

  End Class
End Class
