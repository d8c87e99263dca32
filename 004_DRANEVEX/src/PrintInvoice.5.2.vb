' Draws the fixed header of an invoice page onto the print page's Graphics: company block with an
' optional logo, company contact and bank lines, an order information column, the invoice or
' credit note number with its dates, the customer address with an optional barcode, delivery
' details, and the headings of the line table. Most blocks sit at hard-coded coordinates, and Y is
' reset several times, so the blocks do not push each other down. All data comes from class state
' (mSetup, mSetupPrinting, mOrders, mAmount, the fonts and the column position fields). Only the
' first order supplies header fields, even when several orders are printed together.
Imports System.Drawing.Printing
Imports System.Globalization
Imports PELLANOR

Partial Public Class PrintInvoice

    ''' <summary>
    ''' Returns the vertical position just below the rule under the column headings, so that drawing
    ''' can continue from there. mOrders must hold at least one order, because every block reads
    ''' mOrders(0).
    ''' </summary>
    Private Function mPrintHeader(e As PrintPageEventArgs, RightMargin As Single, Culture As CultureInfo) As Integer
        ' Y is an Integer while font heights are Single, so each addition below is rounded to
        ' whole units.
        Dim Y As Integer = 0
        ' Print logo
        Dim LogoHeight As Integer = 80
        ' A logo set on the first order's template replaces the setup logo; with neither, the
        ' text-only layout further down is used.
        Dim Image As Image = mSetup.Logo
        If mOrders(0).OrderTemplate.Logo IsNot Nothing Then
            Image = mOrders(0).OrderTemplate.Logo
        End If
        If Image IsNot Nothing Then
            ' The logo is scaled to a height of 80 while keeping its aspect ratio. A 400 x 100
            ' image gives 80 * 400 / 100 = 320, which exceeds 260, so the width is capped at 260
            ' and the height becomes 260 * 100 / 400 = 65.
            Dim LogoWidth As Integer = LogoHeight * Image.Width / Image.Height
            If LogoWidth > 260 Then
                LogoWidth = 260
                LogoHeight = LogoWidth * Image.Height / Image.Width
            End If
            Dim LeftX As Integer = 0
            e.Graphics.DrawImage(Image, New RectangleF(LeftX, Y, LogoWidth, LogoHeight))
            ' With a logo, the company name and address start at x 280, to the right of the logo
            ' area, which is at most 260 wide.
            e.Graphics.DrawString(mSetup.Name, LrgFont, Brushes.Black, 280, Y)
            Y += LrgFont.GetHeight(e.Graphics)
            If mSetup.Name2 <> String.Empty Then
                e.Graphics.DrawString(mSetup.Name2, StdFont, Brushes.Black, 280, Y)
                Y += StdFont.GetHeight(e.Graphics)
            End If
            e.Graphics.DrawString(mSetup.MailingAddress, StdFont, Brushes.Black, 280, Y)
            Y += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetup.MailingZip & "  " & mSetup.MailingCity, StdFont, Brushes.Black, 280, Y)
            ' The extra 5 leaves a gap before the contact rows, which follow directly below the
            ' address in the same x 280 column.
            Y += StdFont.GetHeight(e.Graphics) + 5
        Else
            ' Without a logo, the company block starts at the left edge.
            e.Graphics.DrawString(mSetup.Name, LrgFont, Brushes.Black, 0, Y)
            Y += LrgFont.GetHeight(e.Graphics)
            If mSetup.Name2 <> String.Empty Then
                e.Graphics.DrawString(mSetup.Name2, StdFont, Brushes.Black, 0, Y)
                Y += StdFont.GetHeight(e.Graphics)
            End If
            e.Graphics.DrawString(mSetup.MailingAddress, StdFont, Brushes.Black, 0, Y)
            Y += StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetup.MailingZip & "  " & mSetup.MailingCity, StdFont, Brushes.Black, 0, Y)
            ' Resetting Y to 0 makes the contact rows start at the top, at x 280, beside the
            ' left-aligned company block rather than below it.
            Y = 0
        End If
        ' Each contact row prints only when its field is non-empty, with the label at x 280 and
        ' the value at x 360; Y advances only for rows that are drawn, so empty fields leave no
        ' gaps.
        If mSetup.Telephone <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), SmlFont, Brushes.Black, 280, Y)
            e.Graphics.DrawString(mSetup.Telephone, SmlFont, Brushes.Black, 360, Y)
            Y += SmlFont.GetHeight(e.Graphics)
        End If
        If mSetup.Telefax <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture), SmlFont, Brushes.Black, 280, Y)
            e.Graphics.DrawString(mSetup.Telefax, SmlFont, Brushes.Black, 360, Y)
            Y += SmlFont.GetHeight(e.Graphics)
        End If
        If mSetup.CompanyNo <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture), SmlFont, Brushes.Black, 280, Y)
            ' The company number is measured with a maximum width of 160, so a long value wraps
            ' inside its rectangle, and Y advances by the measured height instead of by one line.
            Dim s As SizeF = e.Graphics.MeasureString(mSetup.CompanyNo, SmlFont, 160)
            e.Graphics.DrawString(mSetup.CompanyNo, SmlFont, Brushes.Black, New RectangleF(360, Y, s.Width, s.Height))
            Y += s.Height
        End If
        ' For factoring orders, the IBAN and BIC rows are left out entirely.
        If Not mOrders(0).Factoring Then
            If mSetup.IBAN <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), SmlFont, Brushes.Black, 280, Y)
                e.Graphics.DrawString(mSetup.IBAN, SmlFont, Brushes.Black, 360, Y)
                Y += SmlFont.GetHeight(e.Graphics)
            End If
            If mSetup.BIC <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), SmlFont, Brushes.Black, 280, Y)
                e.Graphics.DrawString(mSetup.BIC, SmlFont, Brushes.Black, 360, Y)
                Y += SmlFont.GetHeight(e.Graphics)
            End If
        End If
        If mSetup.CompanyEmail <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Email", Culture), SmlFont, Brushes.Black, 280, Y)
            e.Graphics.DrawString(mSetup.CompanyEmail, SmlFont, Brushes.Black, 360, Y)
            Y += SmlFont.GetHeight(e.Graphics)
        End If
        If mSetup.CompanyWeb <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Web", Culture), SmlFont, Brushes.Black, 280, Y)
            e.Graphics.DrawString(mSetup.CompanyWeb, SmlFont, Brushes.Black, 360, Y)
            Y += SmlFont.GetHeight(e.Graphics)
        End If
        ' The order information column always starts at y 110, no matter how far the left-hand
        ' blocks reached; labels go at x 530 and values at x 600.
        Y = 110
        ' References, dates, department and project apply to one order, so they are printed only
        ' when a single order is on the invoice; otherwise only the payment term and customer
        ' number are shown.
        If mOrders.Count = 1 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture), SmlFont, Brushes.Black, 530, Y)
            e.Graphics.DrawString(mOrders(0).ID, SmlFont, Brushes.Black, 600, Y)
            Y += SmlFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderDate", Culture), SmlFont, Brushes.Black, 530, Y)
            e.Graphics.DrawString(mOrders(0).OrderDate.ToString("d", Culture), SmlFont, Brushes.Black, 600, Y)
            Y += SmlFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture), SmlFont, Brushes.Black, 530, Y)
            ' A department ID above 0 means a department is set; its number is then appended to
            ' the employee name, e.g. "Name / 12".
            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(mOrders(0).Employee.Name & " / " & mOrders(0).Department.DepartmentNo, SmlFont, Brushes.Black, 600, Y)
            Else
                e.Graphics.DrawString(mOrders(0).Employee.Name, SmlFont, Brushes.Black, 600, Y)
            End If
            Y += SmlFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", Culture), SmlFont, Brushes.Black, 530, Y)
            e.Graphics.DrawString(mOrders(0).YourRef, SmlFont, Brushes.Black, 600, Y)
            Y += SmlFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture), SmlFont, Brushes.Black, 530, Y)
            e.Graphics.DrawString(mOrders(0).Reference, SmlFont, Brushes.Black, 600, Y)
            Y += SmlFont.GetHeight(e.Graphics)
            ' When the due date was set by hand, the payment term row is left out.
            If Not mManualDueDate Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), SmlFont, Brushes.Black, 530, Y)
                e.Graphics.DrawString(mOrders(0).Customer.PaymentTerm.Name, SmlFont, Brushes.Black, 600, Y)
                Y += SmlFont.GetHeight(e.Graphics)
            End If
            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture), SmlFont, Brushes.Black, 530, Y)
                e.Graphics.DrawString(mOrders(0).Department.Name, SmlFont, Brushes.Black, 600, Y)
                Y += SmlFont.GetHeight(e.Graphics)
            End If
            ' The project row is skipped when no project is set or when the setup turns off
            ' project info on invoices.
            If mOrders(0).Project.ID > 0 AndAlso Not mSetupPrinting.NoInvoiceProjectInfo Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture), SmlFont, Brushes.Black, 530, Y)
                e.Graphics.DrawString(mOrders(0).Project.ProjectNo, SmlFont, Brushes.Black, 600, Y)
                ' The project name is drawn in bold, clipped to a 300-wide box at x 300, on the
                ' same row as the project number, so it sits left of the label column.
                e.Graphics.DrawString(mOrders(0).Project.Name, BldFont, Brushes.Black, New RectangleF(300, Y, 300, BldFont.GetHeight(e.Graphics)))
                Y += SmlFont.GetHeight(e.Graphics)
            End If
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), SmlFont, Brushes.Black, 530, Y)
            ' With PhoneOnInvoice set, the customer's phone is added after the number in
            ' parentheses, with the localized "Phone" label.
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders(0).GetCustomer.Phone), SmlFont, Brushes.Black, 600, Y)
            Else
                e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo, SmlFont, Brushes.Black, 600, Y)
            End If
            Y += SmlFont.GetHeight(e.Graphics)
        Else
            If Not mManualDueDate Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), SmlFont, Brushes.Black, 530, Y)
                e.Graphics.DrawString(mOrders(0).Customer.PaymentTerm.Name, SmlFont, Brushes.Black, 600, Y)
                Y += SmlFont.GetHeight(e.Graphics)
            End If
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), SmlFont, Brushes.Black, 530, Y)
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders(0).GetCustomer.Phone), SmlFont, Brushes.Black, 600, Y)
            Else
                e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo, SmlFont, Brushes.Black, 600, Y)
            End If
        End If
        ' Print invoice number and dates
        If mSetupPrinting.MoveInvoiceNo Then
            ' A negative mAmount switches the title from invoice number to credit note; number and
            ' date positions stay the same.
            If mAmount < 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture), LrgFont, Brushes.Black, 280, 125)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture), LrgFont, Brushes.Black, 280, 125)
            End If
            e.Graphics.DrawString(mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 400, 125)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CurrentDate", Culture), LrgFont, Brushes.Black, 280, 150)
            ' InvoiceDate and DueDate are read through .Value, so both must have values here or
            ' the call throws.
            e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 380, 150)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", Culture), LrgFont, Brushes.Black, 280, 175)
            e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 380, 175)
        Else
            If mAmount < 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture), LrgFont, Brushes.Black, 530, 20)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture), LrgFont, Brushes.Black, 530, 20)
            End If
            e.Graphics.DrawString(mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 630, 20)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CurrentDate", Culture), LrgFont, Brushes.Black, 530, 42)
            e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 630, 42)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", Culture), LrgFont, Brushes.Black, 530, 64)
            e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 630, 64)
        End If
        ' The address block's start depends on the top margin: with MarginBounds.Top 100 and a
        ' standard font height of 15, Y becomes 157 - 100 - 15 = 42.
        Y = CInt(157 - e.MarginBounds.Top - StdFont.GetHeight(e.Graphics))
        ' Print customer address
        e.Graphics.DrawString(mOrders(0).GetCustomer.CustomerNo, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        ' The EA image and barcode print only when a subscription number above 0 is configured.
        ' The barcode text joins "2", the number padded to four digits, the service level as an
        ' integer, "0" and the customer number, so number 12, level 3 and customer "A1" give
        ' "2001230A1".
        If mSetupPrinting.EASubscriptionNo > 0 Then
            e.Graphics.DrawImage(My.Resources.EA, 19, Y, 59.05512!, 31.496063!)
            ' Two drawing paths are used: a custom printer resolution whose X is not a multiple of
            ' 100 takes the scaled bitmap path, and every other case draws the barcode at scale 1
            ' at (85, Y + 9).
            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom _
                AndAlso (e.PageSettings.PrinterResolution.X Mod 100) <> 0 Then
                ' Print with higher resolution
                Dim dpiX As Integer = e.Graphics.DpiX / 100
                ' dpiX is the graphics DPI divided by 100, rounded to an integer, and it is passed
                ' to the barcode generator as its scale; at 600 DPI it is 6.
                Dim bmp As Bitmap = Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CInt(mSetupPrinting.EAServiceLevel).ToString() & "0" & mOrders(0).Customer.CustomerNo, 31, dpiX, False, False)
                bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                ' Setting the bitmap's resolution to the graphics DPI, then scaling the point by
                ' 100 / DPI * dpiX, brings the position back to about (85, Y + 9). At 600 DPI, x =
                ' 100 / 600 * 85 * 6 = 85.
                e.Graphics.DrawImage(bmp, New PointF(100 / e.Graphics.DpiX * 85 * dpiX, 100 / e.Graphics.DpiY * (Y + 9) * dpiX))
            Else
                ' Print with normal resolution which comes out OK, and also with PDF-print
                e.Graphics.DrawImage(Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CInt(mSetupPrinting.EAServiceLevel).ToString() & "0" & mOrders(0).Customer.CustomerNo, 31, 1, False, False), 85, Y + 9)
            End If
            ' 32 covers the height of the EA image (about 31.5) so the name prints below it.
            Y += 32
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.Name, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        ' The contact line prints only when the customer asks for it and a contact name exists.
        If mOrders(0).GetCustomer.ContactOnInvoice AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 19, Y)
            Y += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        If mOrders(0).GetCustomer.MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer.MailingAddress2, StdFont, Brushes.Black, 19, Y)
            Y += StdFont.GetHeight(e.Graphics)
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingZip & "  " & mOrders(0).GetCustomer.MailingCity, StdFont, Brushes.Black, 19, Y)
        Y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer.MailingCountry.Name, StdFont, Brushes.Black, 19, Y)
        ' The page number is right-aligned in a 120-wide box that ends at the right margin, at
        ' fixed y 235, using the class's Right format.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", Culture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(RightMargin - 120, 235, 120, CSng(SmlFont.Height)), Right)
        ' When the order has a separate invoiced customer and the invoice is not for several
        ' customers, the ordering customer's number and name print at the left edge, one small
        ' line above y 230.
        If mOrders(0).InvoicedCustomer.ID > 0 AndAlso Not mMultipleCustomers Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderedBy", Culture) & " " & mOrders(0).Customer.CustomerNo & " " & mOrders(0).Customer.Name, SmlFont, Brushes.Black, 0, 230 - SmlFont.GetHeight(e.Graphics))
        End If
        ' The delivery line is built only for single-order invoices, from the non-empty parts
        ' joined by commas. Name "X", address "Road 1" and city "Town" with no zip give
        ' "DeliveredTo X, Road 1,  Town", with two spaces because the empty zip is still joined.
        If mOrders.Count = 1 Then
            Dim DeliveredTo As String
            If mOrders(0).DeliveryName <> String.Empty Then
                DeliveredTo = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveredTo", Culture) & " " & mOrders(0).DeliveryName
                If mOrders(0).DeliveryAddress1 <> String.Empty Then
                    DeliveredTo &= ", " & mOrders(0).DeliveryAddress1
                End If
                If mOrders(0).DeliveryAddress2 <> String.Empty Then
                    DeliveredTo &= ", " & mOrders(0).DeliveryAddress2
                End If
                If mOrders(0).DeliveryZip <> String.Empty OrElse mOrders(0).DeliveryCity <> String.Empty Then
                    DeliveredTo &= ", " & mOrders(0).DeliveryZip & " " & mOrders(0).DeliveryCity
                End If
            Else
                ' Without a delivery name, the localized text saying delivery equals the invoice
                ' address is used instead, and the other delivery fields are ignored.
                DeliveredTo = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveryAddressEqualsInvoiceAddress", Culture)
            End If
            ' The delivery date, if any, is appended in parentheses using a custom format looked
            ' up by order and field name.
            If mOrders(0).DeliveryDate.HasValue Then
                DeliveredTo &= " (" & mOrders(0).DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")) & ")"
            End If
            e.Graphics.DrawString(DeliveredTo, SmlFont, Brushes.Black, 0, 230)
        End If
        ' The table heading always starts at y 250, below every fixed block above, framed by rules
        ' above and below a beige band.
        Y = 250
        e.Graphics.DrawLine(Pens.Black, 0, Y, RightMargin, Y)
        Y += 1
        e.Graphics.FillRectangle(Brushes.Beige, 0, Y, RightMargin, StdFont.Height)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont, Brushes.Black, mArticleNoPos, Y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont, Brushes.Black, mDescriptionPos, Y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(mCountPos, Y, mCountWidth, StdFont.GetHeight(e.Graphics)), Right)
        ' The discount and VAT columns appear only when their width or position is above 0, so
        ' those column fields decide which headings show.
        If mDiscountWidth > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont, Brushes.Black, New RectangleF(mDiscountPos, Y, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If
        ' Price and amount headings say "with tax" when either the setup or the customer asks for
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
        ' With a standard font height of 15, the returned value is 250 + 1 + 15 + 5 = 271.
        Y += 5
        Return Y
    End Function

End Class
