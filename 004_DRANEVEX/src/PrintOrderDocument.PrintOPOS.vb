' Turns one order into a text receipt for a POS receipt printer, and prepares per-job state and
' drawing resources for page printing through a PrintDocument. Bong_OPOS reads mOrder,
' mOrderLines, mOrderDocument, mSetup, mSignature and mCulture without null checks, so they must
' be set before it runs. It fills one StringBuilder with text and OposPrinter codes, section by
' section: header, customer and delivery, lines, totals, document text and signature line. It then
' sends the result to the receipt station, adding a barcode when the printer supports one.
' BeginPrint zeroes the layout fields at the start of each job, and MakeFontsAndBrushes walks the
' print fields and their nested lists to cache fonts and brushes.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Text

Partial Public Class PrintOrderDocument

#Region "Private fields"

#End Region

    ''' <summary>
    ''' Builds the whole receipt as one string and prints it on the receipt station of p; the
    ''' receipt width in characters, p.RecLineChars, drives the rulers and the column truncation.
    ''' </summary>
    Private Sub Bong_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)

        'Vi kan ikke printe sub mm.. (men font er ikke helt monospace, straigtline? men noe å jobbe med)
        Dim lineWidth As Integer

        lineWidth = p.RecLineChars

        Dim sb As New System.Text.StringBuilder

        ' Appended with no line break, so the next text follows the logo directly.
        sb.Append(OposPrinter.PrintTopLogo)

        Dim phoneAndFax As String
        phoneAndFax = String.Empty
        ' With Telephone "123" and Telefax "456" the result is the localized "Phone: 123 Fax:
        ' 456"; with only a fax number there is no leading space.
        If mSetup.Telephone <> String.Empty Then
            phoneAndFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) + ": " + mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If phoneAndFax <> String.Empty Then
                phoneAndFax = phoneAndFax + " " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) + ": " + mSetup.Telefax
            Else
                phoneAndFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) + ": " + mSetup.Telefax
            End If
        End If

        ' Nothing is printed when the shop has neither a phone nor a fax number.
        If phoneAndFax <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC + phoneAndFax)
        End If

        sb.AppendLine()

        If mOrderDocument.Name <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC + OposPrinter.SizeHigh + mOrderDocument.Name)
        End If

        sb.Append(OposPrinter.Reset)
        ' The ruler is exactly lineWidth characters wide and has no line break, so the date and
        ' order number line starts on the next printed line.
        sb.Append(StrDup(lineWidth, "-"))
        ' The date uses the "g" pattern of mCulture, short date plus short time, and the middle
        ' argument is Nothing.
        sb.AppendLine(OposPrinter.MakeLine(Now.ToString("g", mCulture), Nothing, "O.nr: " & mOrder.ID))

        Dim shippingAddress As String
        shippingAddress = String.Empty

        ' When the document treats delivery as the main address and the trimmed delivery name is
        ' not blank, the delivery address gets full lines and the customer's billing details
        ' become one "Faktureres:" line; otherwise the customer gets full lines and the delivery
        ' details become one "Leveres:" line.
        If mOrderDocument.DeliveryAsMainAddress = True AndAlso mOrder.DeliveryName.Trim() <> String.Empty Then
            ' Held in shippingAddress and printed only after the order fields, just before the
            ' closing ruler.
            shippingAddress = DivideBy(", ", "Faktureres: " & mOrder.Customer.Name, mOrder.Customer.MailingAddress, mOrder.Customer.MailingAddress2, _
                                   DivideBy(" ", mOrder.Customer.MailingZip, mOrder.Customer.MailingCity, _
                                            Prefix("Tlf: ", DivideBy(", ", mOrder.Customer.Telephone, mOrder.Customer.Phone))))
            sb.AppendLine("Leveres: " & mOrder.DeliveryName)

            ' The nine-space indent matches the nine-character labels such as "Leveres: " and
            ' "Kunde:   ", so continuation lines align under the value.
            If mOrder.DeliveryAddress1 <> String.Empty Then
                sb.AppendLine("         " & mOrder.DeliveryAddress1)
            End If
            If mOrder.DeliveryAddress2 <> String.Empty Then
                sb.AppendLine("         " & mOrder.DeliveryAddress2)
            End If

            If mOrder.DeliveryZip <> String.Empty OrElse mOrder.DeliveryCity <> String.Empty Then
                sb.AppendLine("         " & mOrder.DeliveryZip & " " & mOrder.DeliveryCity)
            End If
        Else
            If mOrder.DeliveryName <> String.Empty Then
                shippingAddress = DivideBy(", ", "Leveres: " & mOrder.DeliveryName, mOrder.DeliveryAddress1, mOrder.DeliveryAddress2, _
                                           DivideBy(" ", mOrder.DeliveryZip, mOrder.DeliveryCity), _
                                           Prefix("Tlf: ", mOrder.DeliveryPhone))
            End If

            sb.AppendLine("Kunde:   " & mOrder.Customer.Name)
            If mOrder.Customer.MailingAddress <> String.Empty Then
                sb.AppendLine("         " & mOrder.Customer.MailingAddress)
            End If
            If mOrder.Customer.MailingZip <> String.Empty OrElse mOrder.Customer.MailingCity <> String.Empty Then
                sb.AppendLine("         " & mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity)
            End If

            ' Both numbers are trimmed, and the line is printed when either is non-blank.
            If mOrder.Customer.Telephone.Trim <> String.Empty OrElse mOrder.Customer.Phone.Trim <> String.Empty Then
                sb.AppendLine("         Tlf: " + DivideByComma(mOrder.Customer.Telephone.Trim, mOrder.Customer.Phone.Trim))
            End If
        End If

        sb.AppendLine("Selger:  " & mOrder.Employee.Name)
        If mOrder.Reference <> String.Empty Then
            sb.AppendLine("Merket:  " & mOrder.Reference)
        End If
        If mOrder.YourRef <> String.Empty Then
            sb.AppendLine("D. ref:  " & mOrder.YourRef)
        End If
        ' An ID of zero or less is treated as no department; the same test is used for project and
        ' shipping method.
        If mOrder.Department.ID > 0 Then
            sb.AppendLine("Avd:     " & mOrder.Department.Name)
        End If
        If mOrder.Project.ID > 0 Then
            sb.AppendLine("Prosj.:  " & mOrder.Project.ProjectNo)
            sb.AppendLine("         " & mOrder.Project.Name)
            ' Both description lines are printed whenever this flag is set, even if they are
            ' empty.
            If mOrderDocument.PrintExtraProjectInfo Then
                sb.AppendLine("         " & mOrder.Project.Description)
                sb.AppendLine("         " & mOrder.Project.Description2)
            End If
        End If
        sb.AppendLine("Kundenr: " & mOrder.Customer.CustomerNo)
        If mOrder.DeliveryDate.HasValue Then
            ' The format string comes from CustomFormats for the Order DeliveryDate key, with "d"
            ' passed to the lookup.
            sb.AppendLine("Lev.dat: " & mOrder.DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d"), mCulture))
        End If

        If mOrder.ShippingMethod.ID > 0 Then
            sb.AppendLine("Lev.måte: " & mOrder.ShippingMethod.Name)
        End If

        If shippingAddress <> String.Empty Then
            sb.AppendLine(shippingAddress)
        End If

        sb.AppendLine(StrDup(lineWidth, "-"))

        If mOrder.Info <> String.Empty Then
            sb.AppendLine(mOrder.Info)
        End If

        Dim extraField As System.ComponentModel.PropertyDescriptor
        extraField = Nothing

        If mOrderDocument.ExtraField <> String.Empty Then
            ' The property is found by name, ignoring case; if no match exists, extraField stays
            ' Nothing and the layout without an extra field is used.
            extraField = mOrder.OrderLines.GetItemProperties(Nothing).Find(mOrderDocument.ExtraField, True)
        End If

        Dim ExtraFieldDataSize As Integer
        Dim ArticleNoSize As Integer = 0
        Dim ExtraFieldMaxSize As Integer
        Dim currSize As Integer

        For Each ol As OrderLine In Me.mOrderLines
            ' ArticleNoSize ends up as the length of the longest article number, or 0 when there
            ' are no lines.
            If ol.ArticleNo.Length > ArticleNoSize Then ArticleNoSize = ol.ArticleNo.Length
        Next

        If Not extraField Is Nothing Then
            For Each ol As OrderLine In Me.mOrderLines
                currSize = extraField.GetValue(ol).ToString().Length
                If currSize > ExtraFieldDataSize Then ExtraFieldDataSize = currSize
            Next
            ExtraFieldMaxSize = lineWidth

            ' Caps the extra field so the article number, one space and the field fit on one line;
            ' with lineWidth 42 and ArticleNoSize 10 the cap is 31.
            If ExtraFieldDataSize > (lineWidth - ArticleNoSize - 1) Then ExtraFieldDataSize = lineWidth - ArticleNoSize - 1
        Else
            ' Article numbers longer than 8 get their own line, so the description may use the
            ' whole width. Otherwise the description shares the line: with lineWidth 42 and a
            ' longest number of 6, the number is padded to 7 and the description cut to 35,
            ' filling 42 characters.
            If ArticleNoSize > 8 Then
                ExtraFieldMaxSize = lineWidth

            Else
                ExtraFieldMaxSize = lineWidth - ArticleNoSize - 1
            End If
        End If

        For Each ol As OrderLine In mOrderLines
            ' A line is skipped only when all three hold: comment lines are hidden, the article is
            ' hidden on invoices, and the line's net amount is zero.
            If mOrderDocument.HideCommentLines AndAlso ol.Article.HideOnInvoice AndAlso Not ol.NetAmount <> 0 Then
                Continue For
            End If

            If extraField Is Nothing Then
                If ArticleNoSize > 8 Then
                    sb.AppendLine(ol.ArticleNo)
                Else
                    sb.Append(ol.ArticleNo.PadRight(ArticleNoSize + 1))
                End If

                sb.AppendLine(Left(ol.Description, ExtraFieldMaxSize))
            Else
                ' In the extra-field layout, the article number and the truncated extra field
                ' share the first line, and the full, untruncated description follows on its own
                ' line.
                sb.Append(ol.ArticleNo.PadRight(ArticleNoSize + 1))
                sb.AppendLine(Left(CType(extraField.GetValue(ol), String), ExtraFieldDataSize))
                sb.AppendLine(ol.Description)
            End If

            Dim rightText As New StringBuilder
            Dim middleText As New System.Text.StringBuilder

            ' rightText collects count, unit, unit price and discount, and middleText collects the
            ' line amount. "0.###" shows up to three decimals with the current thread culture, so
            ' 3 prints as "3" and 2.5 as "2.5".
            rightText.Append(ol.Count.ToString("0.###"))

            If ol.Article.Unit.Name.Length > 0 Then rightText.Append(" " + ol.Article.Unit.Name)

            ' Unit prices need PrintPrices; discount and line amount also need HideAmount to be
            ' off. PricesWithVat chooses Price and Amount over NetPrice and NetAmount.
            If mOrderDocument.PrintPrices Then
                If mOrderDocument.PricesWithVat Then
                    rightText.Append(" a " + ol.Price.ToString("n", mCulture))
                Else
                    rightText.Append(" a " + ol.NetPrice.ToString("n", mCulture))
                End If

                If Not mOrderDocument.HideAmount Then
                    If ol.Discount <> 0 Then
                        ' The quoted '%' is a literal, so the value is not multiplied by 100; a
                        ' Discount of 12.5 prints as "-12.5%".
                        rightText.Append(" " + (-ol.Discount).ToString("#.##'%'"))
                    End If

                    If mOrderDocument.PricesWithVat Then
                        middleText.Append(ol.Amount.ToString("n", mCulture))
                    Else
                        middleText.Append(ol.NetAmount.ToString("n", mCulture))
                    End If

                End If
            End If

            sb.AppendLine(OposPrinter.MakeLine(rightText.ToString, Nothing, middleText.ToString))
            ' The first serial number gets the "SN: " label, and the rest are indented four spaces
            ' to line up under it.
            If ol.SerialNumbers.Count > 0 Then
                sb.AppendLine("SN: " & ol.SerialNumbers(0).SerialNumber)
                For i As Integer = 1 To ol.SerialNumbers.Count - 1
                    sb.AppendLine("    " & ol.SerialNumbers(i).SerialNumber)
                Next
            End If
            If ol.Info <> String.Empty AndAlso mOrderDocument.PrintLineinfo Then
                sb.AppendLine(ol.Info)
            End If
        Next

        If mOrderLines.Count > 0 Then
            ' The sum covers every entry in mOrderLines, including lines skipped above as hidden
            ' comment lines.
            sb.AppendLine(OposPrinter.Bold & "Antall enheter: " & mOrderLines.Sum(Function(o As OrderLine) o.Count).ToString("0.###", mCulture))
            sb.AppendLine(OposPrinter.Reset)
        End If

        ' The totals block appears only when prices are printed and amounts are not hidden.
        If mOrderDocument.PrintPrices AndAlso Not mOrderDocument.HideAmount Then
            sb.AppendLine(StrDup(lineWidth, "-"))
            If mOrder.InvoiceFeeAmount <> 0 Then
                'Ikke godt å vite om man skal inkludere mva eller ikke (slik at bevisst enkelt fomatert og ikke et norsk mva-tall)
                If mSetupPrinting Is Nothing Then
                    mSetupPrinting = New SetupPrinting()
                End If

                ' The fee is shown including its VAT: an InvoiceFeeAmount of 50 at 25 percent
                ' gives 62.50, padded left to 12 characters.
                sb.AppendLine(OposPrinter.AlignR + mSetupPrinting.InvoiceFeeName + (mOrder.InvoiceFeeAmount * (1 + mOrder.InvoiceFeeVat / 100)).ToString("n", mCulture).PadLeft(12))
            End If

            If mOrderDocument.PricesWithVat Then
                ' With VAT-inclusive prices the gross total comes first, then one "Herav" line per
                ' VAT specification showing its base amount in parentheses and its VAT amount.
                sb.AppendLine(OposPrinter.AlignR + OposPrinter.Bold + "Totalt" + mOrder.Amount.ToString("n", mCulture).PadLeft(12))
                sb.AppendLine(OposPrinter.Reset)
                For Each vatSpec As VatSpecification In mOrder.VatSpecification
                    If vatSpec.VatType = VatTypeEnum.Normal Then
                        sb.Append(OposPrinter.AlignR + "Herav " + vatSpec.Percentage.ToString("0.#") + "% mva (" + vatSpec.Amount.ToString("n", mCulture) + ")")
                        sb.AppendLine(vatSpec.Vat.ToString("n", mCulture).PadLeft(12))
                    Else
                        sb.Append(OposPrinter.AlignR + "Herav ikke fradragsberretiget (" + vatSpec.Amount.ToString("n", mCulture) + ")")
                        sb.AppendLine(vatSpec.Vat.ToString("n", mCulture).PadLeft(12))
                    End If
                Next
            Else
                ' With net prices the net sum comes first, then the VAT per specification, and
                ' finally the gross total in bold.
                sb.Append(OposPrinter.AlignR + "Sum")
                sb.AppendLine(mOrder.NetAmount.ToString("n", mCulture).PadLeft(12))

                For Each vatSpec As VatSpecification In mOrder.VatSpecification
                    If vatSpec.VatType = VatTypeEnum.Normal Then
                        ' The base amount is written in front only when the specification's Amount
                        ' differs from the order's Amount.
                        If vatSpec.Amount <> mOrder.Amount Then
                            sb.Append(vatSpec.Amount.ToString("n", mCulture) + " med ")
                        End If
                        sb.Append(OposPrinter.AlignR + vatSpec.Percentage.ToString("0.#") + "% mva")
                        sb.AppendLine(vatSpec.Vat.ToString("n", mCulture).PadLeft(12))
                    Else
                        If vatSpec.Amount <> mOrder.Amount Then
                            sb.Append(vatSpec.Amount.ToString("n", mCulture) + " ")
                        End If
                        sb.Append(OposPrinter.AlignR + "Uten fradragsrett")
                        sb.AppendLine(vatSpec.Vat.ToString("n", mCulture).PadLeft(12))
                    End If
                Next

                sb.Append(OposPrinter.AlignR + OposPrinter.Bold + "Totalt")
                sb.AppendLine(mOrder.Amount.ToString("n", mCulture).PadLeft(12))
                sb.Append(OposPrinter.Reset)
            End If

        End If

        If mOrderDocument.DocumentText <> String.Empty Then
            sb.AppendLine()
            ' Field codes are expanded before centering, so the centered text is what actually
            ' prints.
            Dim documentText2 As String = ReplaceFieldCodes(mOrderDocument.DocumentText)

            'Sjekk for sentrering
            'Denne sjekk burde og vært lagt til senere i printing da det er snakk litt hvor senteret skal være?
            'Som regel vil man senterer for bredde, ikke mengde tegn
            sb.AppendLine(OposPrinter.CenterSection(documentText2))
            sb.Append(OposPrinter.Reset)
        End If

        If Not mSignature Is Nothing Then
            ' Utskrift av Signatur
            sb.AppendLine()
            ' Only a text placeholder is printed; the image itself is not sent to the printer.
            sb.AppendLine("___SIGN_____")
        End If

        ' When barcodes are supported, the text is sent first, then a Code128 barcode of the order
        ' ID with height and width of three receipt line heights and the text below. FeedCut is
        ' sent last so the cut falls after the barcode; otherwise FeedCut is appended and
        ' everything goes in one call.
        If p.CapRecBarCode Then
            'Først printer vi teksten, så streken..
            p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
            p.PrintBarCode(Microsoft.PointOfService.PrinterStation.Receipt, mOrder.ID.ToString(), Microsoft.PointOfService.BarCodeSymbology.Code128, p.RecLineHeight * 3, p.RecLineHeight * 3, -2, Microsoft.PointOfService.BarCodeTextPosition.Below)
            p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, OposPrinter.FeedCut)
        Else
            sb.Append(OposPrinter.FeedCut)
            p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
        End If

    End Sub
    ''' <summary>
    ''' Replaces the two-letter % codes with employee and order values; for example "%OR" becomes
    ''' the order reference. It then passes the text and the order to PELLANOR.Tools.ReplaceFieldCodes
    ''' for any further codes.
    ''' </summary>
    Private Function ReplaceFieldCodes(ByVal value As String) As String

        Dim text As String = System.Text.RegularExpressions.Regex.Replace(value, "%EN", mOrder.Employee.Name)
        text = System.Text.RegularExpressions.Regex.Replace(text, "%EP", mOrder.Employee.Phone)
        text = System.Text.RegularExpressions.Regex.Replace(text, "%EE", mOrder.Employee.Email)
        text = System.Text.RegularExpressions.Regex.Replace(text, "%YR", mOrder.YourRef)
        text = System.Text.RegularExpressions.Regex.Replace(text, "%OR", mOrder.Reference)
        text = System.Text.RegularExpressions.Regex.Replace(text, "%ON", mOrder.ID.ToString())
        text = System.Text.RegularExpressions.Regex.Replace(text, "%OI", mOrder.Info)

        Return PELLANOR.Tools.ReplaceFieldCodes(text, mOrder)
    End Function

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
        mDescriptionPos = 0.0F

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
    ''' Each call replaces both dictionaries with new empty ones, then fills them from the print
    ''' document's top-level fields and, recursively, its nested lists.
    ''' </summary>
    Private Sub mPrintDocument_MakeFontsAndBrushes(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        mFonts = New Dictionary(Of String, Font)
        mBrushes = New Dictionary(Of Integer, Brush)

        MakeFontsAndBrushes(mOrderDocument.PrintDocument.Fields)
        MakePrintLists(mOrderDocument.PrintDocument.Lists)
    End Sub

    ''' <summary>
    ''' Walks the lists depth-first, handling each list's own fields before descending into its
    ''' sub-lists.
    ''' </summary>
    Private Sub MakePrintLists(ByVal lists As PELLANOR.SmartList(Of PrintList))

        For Each p As PrintList In lists
            MakeFontsAndBrushes(p.Fields)
            MakePrintLists(p.Lists)
        Next

    End Sub

    Private Sub MakeFontsAndBrushes(ByVal fields As PELLANOR.SmartList(Of PrintField))
        For Each fld As PrintField In fields
            ' Font names starting with "#" are skipped, so no Font is created or cached for them.
            If fld.FontName.StartsWith("#") = False Then 'Is not special font..
                If mFonts.ContainsKey(fld.FontName & "." & fld.Size & "." & fld.FontStyle) = False Then
                    mFonts.Add(fld.FontName & "." & fld.Size & "." & fld.FontStyle, New Font(fld.FontName, fld.Size, fld.FontStyle))
                End If
            End If
            ' A brush is created for every field's color, including fields whose font was skipped.
            If mBrushes.ContainsKey(fld.Color.ToArgb) = False Then
                mBrushes.Add(fld.Color.ToArgb, New SolidBrush(fld.Color))
            End If
        Next
    End Sub

End Class
