' Builds order printouts two ways: a plain-text receipt for a POS for .NET receipt printer, and
' the setup for a System.Drawing print job. The receipt routine reads the order, its lines and the
' document settings from shared fields (mOrder, mOrderLines, mOrderDocument, mSetup, mCulture). It
' appends OposPrinter control codes and text to one StringBuilder: header, addresses, lines,
' totals, free text and a signature marker. It then sends the text to the printer, adding a
' Code128 barcode of the order ID when the printer supports one. For graphical printing,
' BeginPrint zeroes the pagination and column-layout fields so each run starts fresh, and the
' font/brush builder walks the document's field tree to fill the caches.
Imports PELLANOR

Partial Public Class PrintOrderDocument

#Region " Order at OPOS receipt printer "
  ''' <summary>
  ''' The receipt width in characters, taken from RecLineChars, drives every separator and column
  ''' width below; at 42 characters, for example, StrDup gives a 42-dash rule.
  ''' </summary>
  Private Sub Bong_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
    Dim len As Integer = p.RecLineChars
    Dim s As New Text.StringBuilder
    s.Append(OposPrinter.PrintTopLogo)

    ' Phone and fax share one centred line; if only the fax is set, it stands alone with no
    ' leading space.
    Dim tel As String = String.Empty
    If mSetup.Telephone <> String.Empty Then
      tel = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
    End If
    If mSetup.Telefax <> String.Empty Then
      If tel <> String.Empty Then
        tel &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      Else
        tel = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      End If
    End If
    If tel <> String.Empty Then s.AppendLine(OposPrinter.AlignC & tel)
    s.AppendLine()
    If mOrderDocument.Name <> String.Empty Then s.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & mOrderDocument.Name)
    s.Append(OposPrinter.Reset)
    s.Append(StrDup(len, "-"))
    ' MakeLine gets the culture-formatted date and the order number as its outer pieces, with
    ' Nothing for the middle piece.
    s.AppendLine(OposPrinter.MakeLine(Now.ToString("g", mCulture), Nothing, "O.nr: " & CStr(mOrder.ID)))

    Dim delivery As String = String.Empty
    ' When the delivery address is the main address, the delivery address is written out line by
    ' line, and the billing customer is folded into one summary string printed at the end of the
    ' header. Otherwise the roles swap: the customer is written out and the delivery address
    ' becomes the summary.
    If mOrderDocument.DeliveryAsMainAddress AndAlso mOrder.DeliveryName.Trim <> String.Empty Then
      delivery = DivideBy(", ", _
                          "Faktureres: " & mOrder.Customer.Name, _
                          mOrder.Customer.MailingAddress, _
                          mOrder.Customer.MailingAddress2, _
                          DivideBy(" ", _
                            mOrder.Customer.MailingZip, _
                            mOrder.Customer.MailingCity, _
                            Prefix("Tlf: ", DivideBy(", ", mOrder.Customer.Telephone, mOrder.Customer.Phone))))
      s.AppendLine("Leveres: " & mOrder.DeliveryName)
      If mOrder.DeliveryAddress1 <> String.Empty Then s.AppendLine("         " & mOrder.DeliveryAddress1)
      If mOrder.DeliveryAddress2 <> String.Empty Then s.AppendLine("         " & mOrder.DeliveryAddress2)
      If mOrder.DeliveryZip <> String.Empty OrElse mOrder.DeliveryCity <> String.Empty Then
        s.AppendLine("         " & mOrder.DeliveryZip & " " & mOrder.DeliveryCity)
      End If
    Else
      ' With no delivery name, delivery stays empty and no summary line is printed later.
      If mOrder.DeliveryName <> String.Empty Then
        delivery = DivideBy(", ", _
                            "Leveres: " & mOrder.DeliveryName, _
                            mOrder.DeliveryAddress1, _
                            mOrder.DeliveryAddress2, _
                            DivideBy(" ", _
                              mOrder.DeliveryZip, _
                              mOrder.DeliveryCity), _
                            Prefix("Tlf: ", mOrder.DeliveryPhone))
      End If
      s.AppendLine("Kunde:   " & mOrder.Customer.Name)
      If mOrder.Customer.MailingAddress <> String.Empty Then s.AppendLine("         " & mOrder.Customer.MailingAddress)
      If mOrder.Customer.MailingZip <> String.Empty OrElse mOrder.Customer.MailingCity <> String.Empty Then
        s.AppendLine("         " & mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity)
      End If
      If mOrder.Customer.Telephone.Trim <> String.Empty OrElse mOrder.Customer.Phone.Trim <> String.Empty Then
        s.AppendLine("         Tlf: " & DivideByComma(mOrder.Customer.Telephone.Trim, mOrder.Customer.Phone.Trim))
      End If
    End If

    s.AppendLine("Selger:  " & mOrder.Employee.Name)

    If mOrder.Reference <> String.Empty Then s.AppendLine("Merket:  " & mOrder.Reference)
    If mOrder.YourRef <> String.Empty Then s.AppendLine("D. ref:  " & mOrder.YourRef)
    If mOrder.Department.ID > 0 Then s.AppendLine("Avd:     " & mOrder.Department.Name)
    If mOrder.Project.ID > 0 Then
      s.AppendLine("Prosj.:  " & CStr(mOrder.Project.ProjectNo))
      s.AppendLine("         " & mOrder.Project.Name)
      If mOrderDocument.PrintExtraProjectInfo Then
        s.AppendLine("         " & mOrder.Project.Description)
        s.AppendLine("         " & mOrder.Project.Description2)
      End If
    End If
    s.AppendLine("Kundenr: " & CStr(mOrder.Customer.CustomerNo))
    ' DeliveryDate is nullable and is printed only when set; its format comes from CustomFormats,
    ' with "d" passed as the last argument.
    If mOrder.DeliveryDate IsNot Nothing Then s.AppendLine("Lev.dat: " & CDate(mOrder.DeliveryDate).ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture))
    If mOrder.ShippingMethod.ID > 0 Then s.AppendLine("Lev.måte: " & mOrder.ShippingMethod.Name)

    If delivery <> String.Empty Then s.AppendLine(delivery)

    s.AppendLine(StrDup(len, "-"))

    If mOrder.Info <> String.Empty Then s.AppendLine(mOrder.Info)

    ' Order lines
    Dim xField As ComponentModel.PropertyDescriptor = Nothing
    ' The extra column is found by name among the order-line list's property descriptors, and Find
    ' with True ignores case. If no property matches, xField stays Nothing and the plain
    ' article/description layout is used.
    If mOrderDocument.ExtraField <> String.Empty Then xField = mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.ExtraField, True)

    ' Column sizing. articleLen is the longest article number. With an extra field, descLen is its
    ' longest value, capped at len - articleLen - 1 (len 42, articleLen 6 gives 35). Without one,
    ' article numbers longer than 8 go on their own line, so descriptions get the full width.
    ' Shorter numbers share the line, so descMax is, for example, 42 - 6 - 1 = 35.
    Dim articleLen As Integer = 0
    Dim descLen As Integer = 0
    Dim descMax As Integer
    For Each line As OrderLine In mOrderLines
      If line.ArticleNo.Length > articleLen Then articleLen = line.ArticleNo.Length
    Next
    If xField IsNot Nothing Then
      Dim len2 As Integer
      For Each line As OrderLine In mOrderLines
        len2 = xField.GetValue(line).ToString.Length
        If len2 > descLen Then descLen = len2
      Next
      descMax = len
      If descLen > len - articleLen - 1 Then descLen = len - articleLen - 1
    Else
      If articleLen > 8 Then
        descMax = len
      Else
        descMax = len - articleLen - 1
      End If
    End If

    For Each line As OrderLine In mOrderLines
      ' A line is skipped only when all three hold: the option is on, the article is hidden on
      ' invoices, and the net amount is zero. The unit total below still counts skipped lines,
      ' because it sums all of mOrderLines.
      If mOrderDocument.HideCommentLines AndAlso line.Article.HideOnInvoice AndAlso line.NetAmount = 0 Then Continue For
      ' The article number is padded to articleLen + 1, so the text after it starts in the same
      ' column on every line.
      If xField Is Nothing Then
        If articleLen > 8 Then
          s.AppendLine(line.ArticleNo)
        Else
          s.Append(line.ArticleNo.PadRight(articleLen + 1))
        End If
        s.AppendLine(Left(line.Description, descMax))
      Else
        s.Append(line.ArticleNo.PadRight(articleLen + 1))
        s.AppendLine(Left(CStr(xField.GetValue(line)), descLen))
        s.AppendLine(line.Description)
      End If

      Dim s1 As New Text.StringBuilder
      Dim s2 As New Text.StringBuilder

      ' s1 collects quantity, unit, unit price and discount for the left side; s2 holds the line
      ' amount for the right side. s2 stays empty when prices are not printed or HideAmount is
      ' set.
      s1.Append(line.Count.ToString("0.###"))
      If line.Article.Unit.Name.Length > 0 Then s1.Append(" " & line.Article.Unit.Name)
      If mOrderDocument.PrintPrices Then
        If mOrderDocument.PricesWithVat Then
          s1.Append(" a " & line.Price.ToString("n", mCulture))
        Else
          s1.Append(" a " & line.NetPrice.ToString("n", mCulture))
        End If
        If Not mOrderDocument.HideAmount Then
          ' The discount is negated and printed with a literal percent sign, so a discount of 10
          ' prints "-10%".
          If line.Discount <> 0 Then s1.Append(" " & (-line.Discount).ToString("#.##'%'"))
          If mOrderDocument.PricesWithVat Then
            s2.Append(line.Amount.ToString("n", mCulture))
          Else
            s2.Append(line.NetAmount.ToString("n", mCulture))
          End If
        End If
      End If
      s.AppendLine(OposPrinter.MakeLine(s1.ToString, Nothing, s2.ToString))

      If line.SerialNumbers.Count > 0 Then
        ' The first serial number carries the "SN:" label; the rest are indented four spaces to
        ' line up under it.
        s.AppendLine("SN: " & line.SerialNumbers(0).lv)
        For i As Integer = 1 To line.SerialNumbers.Count - 1
          s.AppendLine("    " & line.SerialNumbers(i).lv)
        Next
      End If
      If line.Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then s.AppendLine(line.Info)
    Next

    If mOrderLines.Count > 0 Then
      s.AppendLine(OposPrinter.Bold & "Antall enheter: " & mOrderLines.Sum(Function(o) o.Count).ToString("0.###", mCulture))
      s.AppendLine(OposPrinter.Reset)
    End If

    If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
      s.AppendLine(StrDup(len, "-"))
      ' The invoice fee is printed with VAT added: a fee of 50 at 25 % VAT gives 50 * 1.25 =
      ' 62.50. mSetupPrinting is created only when it is first needed.
      If mOrder.InvoiceFeeAmount <> 0D Then
        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
        s.AppendLine(OposPrinter.AlignR & mSetupPrinting.InvoiceFeeName & (mOrder.InvoiceFeeAmount * (1D + mOrder.InvoiceFeeVat / 100)).ToString("n", mCulture).PadLeft(12))
      End If
      ' With VAT-inclusive prices, the gross total comes first and each VAT rate is shown as the
      ' share contained in it. Otherwise the net sum, the VAT per rate and then the gross total
      ' follow. PadLeft(12) right-aligns every amount in a 12-character field.
      If mOrderDocument.PricesWithVat Then
        s.AppendLine(OposPrinter.AlignR & OposPrinter.Bold & "Totalt" & mOrder.Amount.ToString("n", mCulture).PadLeft(12))
        s.AppendLine(OposPrinter.Reset)
        For Each vat As VatSpecification In mOrder.VatSpecification
          ' VAT entries that are not of the Normal type get their own label and no percentage.
          If vat.VatType = DAL.VatType.Normal Then
            s.Append(OposPrinter.AlignR & "Herav " & vat.Percentage.ToString("0.#") & "% mva (" & vat.Amount.ToString("n", mCulture) & ")")
            s.AppendLine(vat.Vat.ToString("n", mCulture).PadLeft(12))
          Else
            s.Append(OposPrinter.AlignR & "Herav ikke fradragsberretiget (" & vat.Amount.ToString("n", mCulture) & ")")
            s.AppendLine(vat.Vat.ToString("n", mCulture).PadLeft(12))
          End If
        Next
      Else
        s.Append(OposPrinter.AlignR & "Sum")
        s.AppendLine(mOrder.NetAmount.ToString("n", mCulture).PadLeft(12))
        For Each vat As VatSpecification In mOrder.VatSpecification
          If vat.VatType = DAL.VatType.Normal Then
            ' The base amount is printed before the rate only when it differs from the order
            ' total, which is when the order carries more than one VAT entry.
            If vat.Amount <> mOrder.Amount Then s.Append(vat.Amount.ToString("n", mCulture) & " med ")
            s.Append(OposPrinter.AlignR & vat.Percentage.ToString("0.#") & "% mva")
            s.AppendLine(vat.Vat.ToString("n", mCulture).PadLeft(12))
          Else
            If vat.Amount <> mOrder.Amount Then s.Append(vat.Amount.ToString("n", mCulture) & " ")
            s.Append(OposPrinter.AlignR & "Uten fradragsrett")
            s.AppendLine(vat.Vat.ToString("n", mCulture).PadLeft(12))
          End If
        Next
        s.Append(OposPrinter.AlignR & OposPrinter.Bold & "Totalt")
        s.AppendLine(mOrder.Amount.ToString("n", mCulture).PadLeft(12))

        s.Append(OposPrinter.Reset)
      End If
    End If
    If mOrderDocument.DocumentText <> String.Empty Then
      s.AppendLine()
      ' Field codes are replaced before the text is centred, so centring works on the final text.
      Dim text As String = ReplaceFieldCodes(mOrderDocument.DocumentText)
      s.AppendLine(OposPrinter.CenterSection(text))
      s.Append(OposPrinter.Reset)
    End If

    ' Only a marker line is printed for a signature; the signature itself is not sent from here.
    If mSignature IsNot Nothing Then
      s.AppendLine()
      s.AppendLine("___SIGN_____")
    End If

    ' A printer that can print barcodes gets three separate calls: the text, then the order-ID
    ' barcode, then the feed-and-cut, so the barcode lands between the text and the cut. Without
    ' that capability, the cut code is added to the end of the single text job.
    If p.CapRecBarCode Then
      p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, s.ToString)
      p.PrintBarCode(Microsoft.PointOfService.PrinterStation.Receipt, CStr(mOrder.ID), Microsoft.PointOfService.BarCodeSymbology.Code128, p.RecLineHeight * 3, p.RecLineHeight * 3, -2, Microsoft.PointOfService.BarCodeTextPosition.Below)
      p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, OposPrinter.FeedCut)
    Else
      s.Append(OposPrinter.FeedCut)
      p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, s.ToString)
    End If
  End Sub

  ''' <summary>
  ''' Replaces the seven percent codes, in this fixed order, with employee and order values. The
  ''' result and the order then go to the shared tool, which handles any remaining codes.
  ''' </summary>
  Private Function ReplaceFieldCodes(ByVal value As String) As String
    Return PELLANOR.Tools.ReplaceFieldCodes(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(value, "%EN", mOrder.Employee.Name), "%EP", mOrder.Employee.Phone), "%EE", mOrder.Employee.Email), "%YR", mOrder.YourRef), "%OR", mOrder.Reference), "%ON", mOrder.ID.ToString), "%OI", mOrder.Info), mOrder)
  End Function
#End Region

#Region " Printing "

  ''' <summary>
  ''' Resets every pagination counter and column position/width to zero, and clears the extra and
  ''' group field descriptors. The page layout is then worked out again from scratch for each print
  ''' run.
  ''' </summary>
  Private Sub mPrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles mPrintDocument.BeginPrint
    mOrderLinePosition = 0
    mOrderLinePositionCounter = 0
    mOrderDocPosition = 0
    mCurrentLine = 0
    mPageCount = 0
    mDocumentFooterPos = 0
    mArticleNoWidth = 0
    mArticleNoPos = 0
    mDescriptionWidth = 0
    mDescriptionPos = 0
    mCountWidth = 0
    mCountPos = 0
    mUnitWidth = 0
    mUnitPos = 0
    mPriceWidth = 0
    mPricePos = 0
    mDiscountWidth = 0
    mDiscountPos = 0
    mAmountWidth = 0
    mAmountPos = 0
    mExtrafieldWidth = 0
    mExtrafieldPos = 0
    mStandardLocationWidth = 0
    mExtraField = Nothing
    mGroupField = Nothing
    mDeliveredPos = 0
    mDeliveredWidth = 0
    mOrderedWidth = 0
    mOrderedPos = 0
    mRemainderPos = 0
    mRemainderWidth = 0
  End Sub

  ''' <summary>
  ''' Builds new caches each time, so fonts and brushes from an earlier run are not reused. They are
  ''' filled from the document's top-level fields and then from every nested list.
  ''' </summary>
  Private Sub mPrintDocument_MakeFontsAndBrushes(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
    mFonts = New Dictionary(Of String, System.Drawing.Font)
    mBrushes = New Dictionary(Of Integer, System.Drawing.Brush)

    MakeFontsAndBrushes(mOrderDocument.PrintDocument.Fields)
    MakePrintLists(mOrderDocument.PrintDocument.Lists)
  End Sub

  ''' <summary>
  ''' Recurses through nested lists, so fields at any depth get their fonts and brushes.
  ''' </summary>
  Private Sub MakePrintLists(ByVal lists As SmartList(Of PrintList))
    For Each printList As PrintList In lists
      MakeFontsAndBrushes(printList.Fields)
      MakePrintLists(printList.Lists)
    Next
  End Sub


  Private Sub MakeFontsAndBrushes(ByVal fields As SmartList(Of PrintField))
    For Each field As PrintField In fields
      ' No font is created for font names starting with "#". Fonts are keyed by name, size and
      ' style joined with dots, so fields with the same combination share one Font.
      If Not field.FontName.StartsWith("#") Then
        If Not mFonts.ContainsKey(field.FontName & "." & field.Size & "." & field.FontStyle) Then
          mFonts.Add(field.FontName & "." & field.Size & "." & field.FontStyle, New System.Drawing.Font(field.FontName, field.Size, field.FontStyle))
        End If
      End If
      ' Brushes are keyed by the colour's ARGB integer, so fields of the same colour share one
      ' SolidBrush.
      If Not mBrushes.ContainsKey(field.Color.ToArgb) Then
        mBrushes.Add(field.Color.ToArgb, New System.Drawing.SolidBrush(field.Color))
      End If
    Next
  End Sub
#End Region

End Class
