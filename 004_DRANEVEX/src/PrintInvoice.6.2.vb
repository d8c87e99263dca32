' Draws the fixed parts of one invoice or credit-note page onto the print graphics: the logo, an
' order-information block, the title and invoice date, the recipient address with an optional
' image and Code128 bitmap, the delivery line, the column heading row and a company footer. Every
' value comes from the first entry of mOrders plus mSetup and mSetupPrinting, so at least one
' order must be loaded before printing. Fonts, alignment objects, column positions and widths,
' mAmount, mPageCount, mManualDueDate and mMultipleCustomers are class state that must be set
' before the call. The returned rectangle marks the space left between the heading row and the
' footer.
Imports PELLANOR

Partial Public Class PrintInvoice

#Region "Member variables"

    ' Pakkeseddel - pg: page number
    ' Pakkeseddel - Definer skrifttyper brugt ved udskrivning af pakkesedler
    ' Pakkeseddel - Justeringsobjekter brugt ved udskrivning af pakkesedler
    ' Pakkeseddel - Definer klare formater af kolonnebredder mv brugt ved udskrivning af pakkesedler
#End Region

#Region "Print routines"
    ''' <summary>
    ''' Positions are absolute page coordinates held in an Integer Y that is reset several times.
    ''' Single values such as font heights are rounded when added to it. RightMargin sets the width
    ''' of the rules and the centred footer text, and Culture selects the resource strings and date
    ''' formats. The result starts 5 units below the heading row and ends 2 units above the footer
    ''' line.
    ''' </summary>
    Private Function mPrintHeader2(ByVal e As Printing.PrintPageEventArgs, ByVal RightMargin As Integer, ByVal Culture As Globalization.CultureInfo) As Rectangle
        ' Start øverst på siden
        Dim Y As Integer = 0

        ' Indsæt den største logo, der kan være gemt i databasen. Den evt. logo, der er gemt i OrderTemplate tilsidesætter den logo vi har i databasen.
        Dim imgHgt As Integer = 80
        ' The setup logo is the default, and a logo on the first order's template replaces it when
        ' one is present.
        Dim imgLogoRectangle As Image
        imgLogoRectangle = mSetup.Logo
        If mOrders(0).OrderTemplate.Logo IsNot Nothing Then
            imgLogoRectangle = mOrders(0).OrderTemplate.Logo
        End If
        If imgLogoRectangle IsNot Nothing Then
            ' The width is scaled to a fixed height of 80 so the aspect ratio is kept. A 400×100
            ' logo gives 80*400/100 = 320, which is over the 260 cap, so the width becomes 260 and
            ' the height becomes 260*100/400 = 65.
            Dim imgWid As Integer = imgHgt * imgLogoRectangle.Width / imgLogoRectangle.Height
            If imgWid > 260 Then
                imgWid = 260
                imgHgt = imgWid * imgLogoRectangle.Height / imgLogoRectangle.Width
            End If
            Dim Left As Integer = 0
            e.Graphics.DrawImage(imgLogoRectangle, New RectangleF(Left, Y, imgWid, imgHgt))
        End If
        ' The information block starts at 60 even though the logo can reach 80 high, because its
        ' labels (x 500) and values (x 600) lie to the right of the logo's maximum width of 260.
        Y = 60

        ' With exactly one order the full reference block is printed. With several orders only the
        ' payment term and customer number appear, still taken from the first order.
        If mOrders.Count = 1 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture), StdFont, Brushes.Black, 500, Y)
            e.Graphics.DrawString(": " & mOrders(0).ID, StdFont, Brushes.Black, 600, Y)
            ' Each printed row moves Y down by one standard-font line height.
            Y += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderDate", Culture), StdFont, Brushes.Black, 500, Y)
            e.Graphics.DrawString(": " & mOrders(0).OrderDate.ToString("d", Culture), StdFont, Brushes.Black, 600, Y)
            Y += StdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture), StdFont, Brushes.Black, 500, Y)
            ' A Department ID above zero is treated as "department set": the department number is
            ' added to the employee name here, and a Department row is added further down.
            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(": " & mOrders(0).Employee.Name & " / " & mOrders(0).Department.DepartmentNo, StdFont, Brushes.Black, 600, Y)
            Else
                e.Graphics.DrawString(": " & mOrders(0).Employee.Name, StdFont, Brushes.Black, 600, Y)
            End If
            Y += StdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", Culture), StdFont, Brushes.Black, 500, Y)
            e.Graphics.DrawString(": " & mOrders(0).YourRef, StdFont, Brushes.Black, 600, Y)
            Y += StdFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture), StdFont, Brushes.Black, 500, Y)
            e.Graphics.DrawString(": " & mOrders(0).Reference, StdFont, Brushes.Black, 600, Y)
            Y += StdFont.GetHeight(e.Graphics)

            ' The payment-term row is left out when mManualDueDate is set, in both the
            ' single-order and the multi-order branch.
            If Not mManualDueDate Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), StdFont, Brushes.Black, 500, Y)
                e.Graphics.DrawString(": " & mOrders(0).Customer.PaymentTerm.Name, StdFont, Brushes.Black, 600, Y)
                Y += StdFont.GetHeight(e.Graphics)
            End If

            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture), StdFont, Brushes.Black, 500, Y)
                e.Graphics.DrawString(": " & mOrders(0).Department.Name, StdFont, Brushes.Black, 600, Y)
                Y += StdFont.GetHeight(e.Graphics)
            End If

            ' The project row needs a project ID above zero and the NoInvoiceProjectInfo flag
            ' switched off. The project name is drawn at x 300, to the left of the label column.
            If mOrders(0).Project.ID > 0 AndAlso Not mSetupPrinting.NoInvoiceProjectInfo Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture), StdFont, Brushes.Black, 500, Y)
                e.Graphics.DrawString(": " & mOrders(0).Project.ProjectNo, StdFont, Brushes.Black, 600, Y)
                e.Graphics.DrawString(mOrders(0).Project.Name, StdFont, Brushes.Black, 300, Y)
                Y += StdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), StdFont, Brushes.Black, 500, Y)
            ' When PhoneOnInvoice is set, the phone number is added in parentheses after the
            ' customer number, using the localized "Phone" label.
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer.CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders(0).GetCustomer.Phone), StdFont, Brushes.Black, 600, Y)
            Else
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 600, Y)
            End If
            Y += StdFont.GetHeight(e.Graphics)

        Else
            ' This branch does not advance Y after the customer number, because Y is reset to the
            ' top of the page straight afterwards.
            If Not mManualDueDate Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), StdFont, Brushes.Black, 500, Y)
                e.Graphics.DrawString(": " & mOrders(0).Customer.PaymentTerm.Name, StdFont, Brushes.Black, 600, Y)
                Y += StdFont.GetHeight(e.Graphics)
            End If
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), StdFont, Brushes.Black, 500, Y)
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer.CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders(0).GetCustomer.Phone), StdFont, Brushes.Black, 600, Y)
            Else
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 600, Y)
            End If

        End If

        ' The title is drawn from the top edge of the page (Y 0) at x 500, above the information
        ' block that starts at 60.
        Y = 0

        ' Tekst 
        If mAmount < 0 Then
            ' A negative mAmount switches the title to the credit-note label. In both cases the
            ' first order's InvoiceNo follows.
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, Y)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, Y)
        End If
        Y += LrgFont.GetHeight(e.Graphics)
        ' InvoiceDate is read with .Value, so it must have a value here. The format gives the day
        ' with a dot, the full month name and the year in Culture.
        e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d. MMMM yyyy", Culture), StdFont, Brushes.Black, 500, Y)

        ' Y is set back one line so that the customer-number line ends at y 117. The address block
        ' then continues downward at x 19.
        Y = 117 - StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        ' A positive EASubscriptionNo turns on the image and the Code128 bitmap. Their text is
        ' "2", the subscription number padded to four digits, the service level, "0" and the
        ' customer number, so subscription 7 gives "0007".
        If mSetupPrinting.EASubscriptionNo > 0 Then
            e.Graphics.DrawImage(My.Resources.Resources.EA, 19, Y, 59.05512F, 31.496063F)
            ' On a custom printer resolution whose X is not a multiple of 100, the bitmap is built
            ' at scale CInt(DpiX/100) and its resolution is set to the device DPI. The drawing
            ' point is then scaled back by 100/DPI. At 600 DPI the scale is 6 and x = 100/600*85*6
            ' = 85, the same position the else branch uses. At resolutions that are not whole
            ' hundreds, CInt rounding shifts it slightly.
            If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                Dim ResolutionScale As Integer = CInt(e.Graphics.DpiX / 100.0F)
                Dim Bm As Bitmap = Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mOrders(0).Customer.CustomerNo, 31, ResolutionScale, False, False)
                Bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                e.Graphics.DrawImage(Bm, New PointF(100.0F / e.Graphics.DpiX * 85 * ResolutionScale, 100.0F / e.Graphics.DpiY * (Y + 9) * ResolutionScale))
            Else
                e.Graphics.DrawImage(Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mOrders(0).Customer.CustomerNo, 31, 1, False, False), 85, Y + 9)
            End If
            ' The image height is about 31.5, so 32 units are reserved before the customer name.
            Y += 32
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.Name, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        ' The "V/" contact line is printed only when the customer's ContactOnInvoice flag is set
        ' and the contact text is not empty.
        If mOrders(0).GetCustomer.ContactOnInvoice AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 19, Y)
            Y += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        ' The second mailing-address line is skipped when it is empty, so the lines below move up
        ' by one line.
        If mOrders(0).GetCustomer.MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress2, StdFont, Brushes.Black, 19, Y)
            Y += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingZip & "  " & mOrders(0).GetCustomer.MailingCity, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingCountry.Name, StdFont, Brushes.Black, 19, Y)

        ' The page number is right-aligned inside a box 120 wide that ends at RightMargin, at y
        ' 235.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", Culture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(RightMargin - 120, 235, 120, SmlFont.Height), Right)
        ' The "ordered by" line sits one small-font line above y 230. It shows the first order's
        ' Customer and appears only when InvoicedCustomer has an ID above zero and
        ' mMultipleCustomers is false.
        If mOrders(0).InvoicedCustomer.ID > 0 AndAlso Not mMultipleCustomers Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderedBy", Culture) & ":", SmlFont, Brushes.Black, 0, 230 - SmlFont.GetHeight(e.Graphics))
            e.Graphics.DrawString(mOrders(0).Customer.CustomerNo & "/" & mOrders(0).Customer.Name & ", " & mOrders(0).Customer.MailingCity, SmlFont, Brushes.Black, 70, 230 - SmlFont.GetHeight(e.Graphics))
        End If

        ' The delivery line is printed only for a single order. It joins the delivery name with
        ' each non-empty address part, separated by ", ". Zip and city are added as one part when
        ' either of them is non-empty.
        If mOrders.Count = 1 Then
            Dim DelAdr As String
            If mOrders(0).DeliveryName <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveredTo", Culture) & ":", SmlFont, Brushes.Black, 0, 230)
                DelAdr = mOrders(0).DeliveryName
                If mOrders(0).DeliveryAddress1 <> String.Empty Then
                    DelAdr &= ", " & mOrders(0).DeliveryAddress1
                End If
                If mOrders(0).DeliveryAddress2 <> String.Empty Then
                    DelAdr &= ", " & mOrders(0).DeliveryAddress2
                End If
                If mOrders(0).DeliveryZip <> String.Empty OrElse mOrders(0).DeliveryCity <> String.Empty Then
                    DelAdr &= ", " & mOrders(0).DeliveryZip & " " & mOrders(0).DeliveryCity
                End If
            Else
                ' When no delivery name is set, a localized text is printed in place of the
                ' address. In that case no "DeliveredTo" label is drawn.
                DelAdr = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveryAddressEqualsInvoiceAddress", Culture)
            End If
            If mOrders(0).DeliveryDate.HasValue Then
                ' When a delivery date exists it is added in parentheses, using the format
                ' returned by CustomFormats for the order's DeliveryDate, with "d" passed as the
                ' last argument.
                DelAdr &= " (" & mOrders(0).DeliveryDate.Value.ToString(DRANEVEX.CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")) & ")"
            End If
            e.Graphics.DrawString(DelAdr, SmlFont, Brushes.Black, 70, 230)
        End If

        ' The heading row always starts at y 250: a rule, a beige band one standard-font line high
        ' starting at 251, the column captions, then a second rule.
        Y = 250
        e.Graphics.DrawLine(Pens.Black, 0, Y, RightMargin, Y)
        Y += 1
        e.Graphics.FillRectangle(Brushes.Beige, 0, Y, RightMargin, StdFont.Height)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont, Brushes.Black, mArticleNoPos, Y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont, Brushes.Black, mDescriptionPos, Y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(mCountPos, Y, mCountWidth, StdFont.GetHeight(e.Graphics)), Right)
        ' The Discount and "M" captions are drawn only when their column has a positive width or
        ' position, so these columns can be switched off through the layout values.
        If mDiscountWidth > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont, Brushes.Black, New RectangleF(mDiscountPos, Y, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If
        ' The tax-inclusive captions are used if either the print setup or the customer asks for
        ' invoices with VAT.
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(0).GetCustomer.InvoiceWithVat Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, Y, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, Y, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, Y, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, Y, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If
        If mVatPos > 0 Then
            e.Graphics.DrawString("M", StdFont, Brushes.Black, New RectangleF(mVatPos, Y, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If
        Y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, Y, RightMargin, Y)
        ' This Y, 5 units below the lower heading rule, becomes the top of the returned rectangle.
        Y += 5

        ' Detaljer i bunden af siden
        ' Beregn bunden af siden, 
        Dim Y1 As Integer = e.MarginBounds.Height
        ' The footer rule is placed at MarginBounds.Height, but it moves up if a bold line plus
        ' two normal lines would pass PrintableArea.Bottom. Example: height 1000, lines of 20 +
        ' 2*15 = 50, bottom 1030. Since 1050 > 1030, the rule moves to 980.
        If Y1 + FrmBldFont.GetHeight(e.Graphics) + (FrmFont.GetHeight(e.Graphics) * 2) > e.PageSettings.PrintableArea.Bottom Then
            Y1 = e.PageSettings.PrintableArea.Bottom - FrmBldFont.GetHeight(e.Graphics) - (FrmFont.GetHeight(e.Graphics) * 2)
        End If
        Dim SigLine As Integer = Y1
        e.Graphics.DrawLine(Pens.Black, 0, SigLine, e.MarginBounds.Width, SigLine)

        ' Name2 is added after " - " only when it is not blank, and the result is centred across
        ' RightMargin.
        If String.IsNullOrWhiteSpace(mSetup.Name2) Then
            e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, SigLine, RightMargin, FrmBldFont.GetHeight(e.Graphics)), Center)
        Else
            e.Graphics.DrawString(mSetup.Name & " - " & mSetup.Name2, FrmBldFont, Brushes.Black, New RectangleF(0, SigLine, RightMargin, FrmBldFont.GetHeight(e.Graphics)), Center)
        End If
        SigLine += FrmBldFont.GetHeight(e.Graphics)

        Dim S As String

        ' The first footer line always holds the mailing address. The visiting address, phone and
        ' fax are added with " - " separators only when each one is non-empty.
        S = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
        If mSetup.VisitingAddress <> String.Empty Then
            S &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", Culture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
        End If
        If mSetup.Telephone <> String.Empty Then
            S &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            S &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ": " & mSetup.Telefax
        End If
        e.Graphics.DrawString(S, FrmFont, Brushes.Black, New RectangleF(0, SigLine, RightMargin, SigLine), Center)
        SigLine += FrmFont.GetHeight(e.Graphics)

        ' The second footer line starts empty, so an empty CompanyEmail with a non-empty web
        ' address produces a line that begins with " - ".
        S = String.Empty
        If mSetup.CompanyEmail <> String.Empty Then
            S &= mSetup.CompanyEmail
        End If
        If mSetup.CompanyWeb <> String.Empty Then
            S &= " - " & mSetup.CompanyWeb
        End If
        If mSetup.CompanyNo <> String.Empty Then
            S &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture) & ": " & mSetup.CompanyNo
        End If
        ' IBAN and BIC are left out whenever the first order is marked for factoring.
        If Not mOrders(0).Factoring Then
            If mSetup.IBAN <> String.Empty Then
                S &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture) & ": " & mSetup.IBAN
            End If
            If mSetup.BIC <> String.Empty Then
                S &= " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture) & ": " & mSetup.BIC
            End If
        End If
        e.Graphics.DrawString(S, FrmFont, Brushes.Black, New RectangleF(0, SigLine, RightMargin, SigLine), Center)

        ' The height Y1 - Y - 2 leaves a gap of 2 units above the footer rule.
        Return New Rectangle(0, Y, RightMargin, Y1 - Y - 2)
    End Function

#End Region

End Class
