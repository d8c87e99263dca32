' Lays out the continuation-page header at fixed page coordinates, using one vertical cursor that
' is reset for each block: the order details on the right, the title above them, the customer
' address on the left, the delivery line, the heading band and the footer. Only the first order in
' mOrders is read, and the number of orders decides how many detail lines are shown. The fonts,
' string formats, column positions and flags in the fields below are read here but never assigned,
' so they must be set before mPrintHeader2 runs.
Imports System.Drawing.Printing
Partial Public Class PrintInvoice
#Region "Member Variables"

#End Region

    ''' <summary>
    ''' Hver 2. side af en ordre med flere salgskvitteringer. Udskriver kundes adresse. Endvidere vist sidehoved, sidefod og kolonneoverskrifter.
    ''' </summary>
    ''' <param name="e">Printsider</param>
    ''' <returns>Margener på 2. side</returns>
    Private Function mPrintHeader2(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal RightMargin As Integer, Culture As System.Globalization.CultureInfo) As Rectangle
        Dim lFooterPos As Integer
        ' The logo is scaled to this height first and capped at 260 wide. For example, a 300x200
        ' image becomes 120x80, while a 400x100 image would be 320 wide, so it is capped to
        ' 260x65.
        Dim lLogoHeight As Integer = 80
        Dim p As Integer
        ' A logo on the first order's template overrides the setup logo, and without either no
        ' image is drawn.
        Dim lLogo As Image = mSetup.Logo

        If mOrders(0).OrderTemplate.Logo IsNot Nothing Then lLogo = mOrders(0).OrderTemplate.Logo

        If lLogo IsNot Nothing Then
            ' The division produces a Double that is rounded when it is stored in the Integer.
            Dim lLogoWidth As Integer = lLogoHeight * lLogo.Width / lLogo.Height

            If lLogoWidth > 260 Then
                lLogoWidth = 260
                lLogoHeight = lLogoWidth * lLogo.Height / lLogo.Width
            End If

            Dim lLogoPos As Integer = 0
            ' p is still 0 at this point, so the logo is anchored at the top-left corner.
            e.Graphics.DrawImage(lLogo, New RectangleF(lLogoPos, p, lLogoWidth, lLogoHeight))
        End If

        ' Order details start at y=60, with labels at x=500 and values after the colon at x=600;
        ' each line advances p by one StdFont line height.
        p = 60

        If mOrders.Count = 1 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture), StdFont, Brushes.Black, 500, p)
            e.Graphics.DrawString(": " & mOrders(0).ID, StdFont, Brushes.Black, 600, p)
            p = p + StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderDate", Culture), StdFont, Brushes.Black, 500, p)
            e.Graphics.DrawString(": " & mOrders(0).OrderDate.ToString("d", Culture), StdFont, Brushes.Black, 600, p)
            p = p + StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture), StdFont, Brushes.Black, 500, p)
            ' A department with an ID above 0 counts as set, so its number is appended to the
            ' employee name, and it also gets its own line further down.
            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(": " & mOrders(0).Employee.Name & " / " & mOrders(0).Department.DepartmentNo, StdFont, Brushes.Black, 600, p)
            Else
                e.Graphics.DrawString(": " & mOrders(0).Employee.Name, StdFont, Brushes.Black, 600, p)
            End If
            p = p + StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", Culture), StdFont, Brushes.Black, 500, p)
            e.Graphics.DrawString(": " & mOrders(0).YourRef, StdFont, Brushes.Black, 600, p)
            p = p + StdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture), StdFont, Brushes.Black, 500, p)
            e.Graphics.DrawString(": " & mOrders(0).Reference, StdFont, Brushes.Black, 600, p)
            p = p + StdFont.GetHeight(e.Graphics)

            If Not mManualDueDate Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), StdFont, Brushes.Black, 500, p)
                e.Graphics.DrawString(": " & mOrders(0).Customer.PaymentTerm.Name, StdFont, Brushes.Black, 600, p)
                p = p + StdFont.GetHeight(e.Graphics)
            End If

            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture), StdFont, Brushes.Black, 500, p)
                e.Graphics.DrawString(": " & mOrders(0).Department.Name, StdFont, Brushes.Black, 600, p)
                p = p + StdFont.GetHeight(e.Graphics)
            End If

            If mOrders(0).Project.ID > 0 AndAlso Not mSetupPrinting.NoInvoiceProjectInfo Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture), StdFont, Brushes.Black, 500, p)
                e.Graphics.DrawString(": " & mOrders(0).Project.ProjectNo, StdFont, Brushes.Black, 600, p)
                ' The project name goes at x=300, to the left of the label column, on the same
                ' line as the project number.
                e.Graphics.DrawString(mOrders(0).Project.Name, StdFont, Brushes.Black, 300, p)
                p = p + StdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), StdFont, Brushes.Black, 500, p)
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer().CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders(0).GetCustomer().Phone), StdFont, Brushes.Black, 600, p)
            Else
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer().CustomerNo, StdFont, Brushes.Black, 600, p)
            End If

            p = p + StdFont.GetHeight(e.Graphics)
        Else
            If Not mManualDueDate Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), StdFont, Brushes.Black, 500, p)
                e.Graphics.DrawString(": " & mOrders(0).Customer.PaymentTerm.Name, StdFont, Brushes.Black, 600, p)
                p = p + StdFont.GetHeight(e.Graphics)
            End If

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), StdFont, Brushes.Black, 500, p)
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer().CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders(0).GetCustomer().Phone), StdFont, Brushes.Black, 600, p)
            Else
                e.Graphics.DrawString(": " & mOrders(0).GetCustomer().CustomerNo, StdFont, Brushes.Black, 600, p)
            End If
        End If

        ' The title block is drawn from the very top in the large font, so the details block
        ' starting at 60 has to stay below the title and date.
        p = 0

        If mAmount < 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, p)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture) & " " & mOrders(0).InvoiceNo, LrgFont, Brushes.Black, 500, p)
        End If

        p = p + LrgFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d. MMMM yyyy", Culture), StdFont, Brushes.Black, 500, p)

        ' The customer number is placed so its line ends at y=117. For example, with a StdFont
        ' height of 15 it is drawn at 102, and the name follows at 117, or below the barcode.
        p = 117 - StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer().CustomerNo, StdFont, Brushes.Black, 19, p)
        p = p + StdFont.GetHeight(e.Graphics)

        ' The barcode data is "2", the subscription number padded to four digits, the service
        ' level as an integer, "0", and the customer number; for subscription 12 the second part
        ' is "0012".
        If mSetupPrinting.EASubscriptionNo > 0 Then
            e.Graphics.DrawImage(My.Resources.Resources.EA, 19, p, 59.05512F, 31.496063F)

            ' For a custom printer resolution whose X is not a multiple of 100, the barcode is
            ' built at an integer scale of DpiX/100 and given the device resolution. Its position
            ' is divided back by the DPI, so at DpiX 360 the factor rounds to 4 and x becomes
            ' 100/360*85*4 ≈ 94.4.
            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                Dim lCode128Factor As Integer = e.Graphics.DpiX / 100.0F

                Dim eaCode As Bitmap = PELLANOR.Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CInt(mSetupPrinting.EAServiceLevel) & "0" & mOrders(0).Customer.CustomerNo, 31, lCode128Factor, False, False)
                eaCode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                e.Graphics.DrawImage(eaCode, New PointF(100 / e.Graphics.DpiX * 85 * lCode128Factor, 100 / e.Graphics.DpiY * (p + 9) * lCode128Factor))
            Else
                ' In every other case the barcode is drawn at scale 1 at x=85, 9 units below the
                ' cursor, to the right of the small image at x=19.
                e.Graphics.DrawImage(PELLANOR.Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CInt(mSetupPrinting.EAServiceLevel) & "0" & mOrders(0).Customer.CustomerNo, 31, 1, False, False), 85, p + 9)
            End If

            ' This moves the address block below the image, which is about 31.5 high.
            p = p + 32
        End If

        e.Graphics.DrawString(mOrders(0).GetCustomer().Name, StdFont, Brushes.Black, 19, p)
        p = p + StdFont.GetHeight(e.Graphics)

        ' The contact line appears only when the customer both asks for it and has a non-empty
        ' contact.
        If mOrders(0).GetCustomer().ContactOnInvoice AndAlso mOrders(0).GetCustomer().Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer().Contact, StdFont, Brushes.Black, 19, p)
            p = p + StdFont.GetHeight(e.Graphics)
        End If

        e.Graphics.DrawString(mOrders(0).GetCustomer().MailingAddress, StdFont, Brushes.Black, 19, p)
        p = p + StdFont.GetHeight(e.Graphics)

        If mOrders(0).GetCustomer().MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer().MailingAddress2, StdFont, Brushes.Black, 19, p)
            p = p + StdFont.GetHeight(e.Graphics)
        End If

        e.Graphics.DrawString(mOrders(0).GetCustomer().MailingZip & "  " & mOrders(0).GetCustomer().MailingCity, StdFont, Brushes.Black, 19, p)
        p = p + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mOrders(0).GetCustomer().MailingCountry.Name, StdFont, Brushes.Black, 19, p)
        ' The page number sits right-aligned in a 120-wide box that ends at RightMargin, at y=235
        ' just above the heading band.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", Culture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(RightMargin - 120, 235, 120, SmlFont.Height), Right)

        ' This line reads Customer rather than GetCustomer(), and it sits one small-font line
        ' above the delivered-to line at y=230.
        If mOrders(0).InvoicedCustomer.ID > 0 AndAlso Not mMultipleCustomers Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderedBy", Culture) & ":", SmlFont, Brushes.Black, 0, 230 - SmlFont.GetHeight(e.Graphics))
            e.Graphics.DrawString(mOrders(0).Customer.CustomerNo & "/" & mOrders(0).Customer.Name & ", " & mOrders(0).Customer.MailingCity, SmlFont, Brushes.Black, 70, 230 - SmlFont.GetHeight(e.Graphics))
        End If

        If mOrders.Count = 1 Then
            Dim lDeliverTo As String

            ' The delivery text joins the non-empty parts with ", ", and zip and city are added
            ' together if either one is set. An example result is "Name, Street 1, 8000 City".
            If mOrders(0).DeliveryName <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveredTo", Culture) & ":", SmlFont, Brushes.Black, 0, 230)

                lDeliverTo = mOrders(0).DeliveryName
                If mOrders(0).DeliveryAddress1 <> String.Empty Then lDeliverTo = lDeliverTo & ", " & mOrders(0).DeliveryAddress1
                If mOrders(0).DeliveryAddress2 <> String.Empty Then lDeliverTo = lDeliverTo & ", " & mOrders(0).DeliveryAddress2
                If mOrders(0).DeliveryZip <> String.Empty OrElse mOrders(0).DeliveryCity <> String.Empty Then lDeliverTo = lDeliverTo & ", " & mOrders(0).DeliveryZip & " " & mOrders(0).DeliveryCity
            Else
                lDeliverTo = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveryAddressEqualsInvoiceAddress", Culture)
            End If

            If mOrders(0).DeliveryDate.HasValue Then
                ' The format comes from CustomFormats for the order's DeliveryDate. It is called
                ' without Culture, so the thread's current culture applies, unlike the other dates
                ' on the page.
                lDeliverTo = lDeliverTo & " (" & mOrders(0).DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")) & ")"
            End If

            e.Graphics.DrawString(lDeliverTo, SmlFont, Brushes.Black, 70, 230)
        End If

        ' The column heading band always starts at y=250 and is filled one unit below the rule so
        ' the line stays visible.
        p = 250
        e.Graphics.DrawLine(Pens.Black, 0, p, RightMargin, p)
        p = p + 1
        e.Graphics.FillRectangle(Brushes.Beige, 0, p, RightMargin, StdFont.Height)

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont, Brushes.Black, mArticleNoPos, p)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont, Brushes.Black, mDescriptionPos, p)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(mCountPos, p, mCountWidth, StdFont.GetHeight(e.Graphics)), Right)

        If mDiscountWidth > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont, Brushes.Black, New RectangleF(mDiscountPos, p, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If

        ' Headings that include tax are chosen if either the setup or the customer requests
        ' VAT-inclusive invoices.
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(0).GetCustomer.InvoiceWithVat Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, p, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, p, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, p, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, p, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If

        If mVatPos > 0 Then
            e.Graphics.DrawString("M", StdFont, Brushes.Black, New RectangleF(mVatPos, p, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If

        ' A second rule closes the band, and the 5-unit gap leaves p at the top of the area
        ' returned for the invoice lines.
        p = p + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, p, RightMargin, p)
        p = p + 5

        ' The footer needs one bold line plus two regular lines. If that would run past the
        ' printable bottom, it is moved up: with a height of 1000, lines of 15 and 12, and a
        ' bottom of 1030, it starts at 1030-39=991.
        lFooterPos = e.MarginBounds.Height
        If lFooterPos + FrmBldFont.GetHeight(e.Graphics) + FrmFont.GetHeight(e.Graphics) * 2 > e.PageSettings.PrintableArea.Bottom Then
            lFooterPos = e.PageSettings.PrintableArea.Bottom - FrmBldFont.GetHeight(e.Graphics) - FrmFont.GetHeight(e.Graphics) * 2
        End If

        ' lFooterPos is kept unchanged for the returned height, while FooterPos advances line by
        ' line.
        Dim FooterPos As Integer = lFooterPos

        e.Graphics.DrawLine(Pens.Black, 0, FooterPos, e.MarginBounds.Width, FooterPos)
        ' The second name is appended with " - " only when it is neither null nor whitespace.
        If String.IsNullOrWhiteSpace(mSetup.Name2) Then
            e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, FooterPos, RightMargin, FrmBldFont.GetHeight(e.Graphics)), Center)
        Else
            e.Graphics.DrawString(mSetup.Name & " - " & mSetup.Name2, FrmBldFont, Brushes.Black, New RectangleF(0, FooterPos, RightMargin, FrmBldFont.GetHeight(e.Graphics)), Center)
        End If
        FooterPos = FooterPos + FrmBldFont.GetHeight(e.Graphics)

        ' The first footer line always has the mailing address, and the visiting address, phone
        ' and fax are each appended with " - " only when non-empty.
        Dim lSetup As String = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
        If mSetup.VisitingAddress <> String.Empty Then
            lSetup = lSetup & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", Culture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
        End If

        If mSetup.Telephone <> String.Empty Then
            lSetup = lSetup & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture) & ": " & mSetup.Telephone
        End If

        If mSetup.Telefax <> String.Empty Then
            lSetup = lSetup & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ": " & mSetup.Telefax
        End If

        e.Graphics.DrawString(lSetup, FrmFont, Brushes.Black, New RectangleF(0, FooterPos, RightMargin, FooterPos), Center)
        FooterPos = FooterPos + FrmFont.GetHeight(e.Graphics)

        ' The second footer line is rebuilt from empty; email, web and company number are added
        ' when present.
        lSetup = String.Empty
        If mSetup.CompanyEmail <> String.Empty Then
            lSetup = lSetup & mSetup.CompanyEmail
        End If

        If mSetup.CompanyWeb <> String.Empty Then
            lSetup = lSetup & " - " & mSetup.CompanyWeb
        End If

        If mSetup.CompanyNo <> String.Empty Then
            lSetup = lSetup & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture) & ": " & mSetup.CompanyNo
        End If

        ' Bank details are left out of the footer when the first order is marked for factoring.
        If Not mOrders(0).Factoring Then
            If mSetup.IBAN <> String.Empty Then
                lSetup = lSetup & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture) & ": " & mSetup.IBAN
            End If

            If mSetup.BIC <> String.Empty Then
                lSetup = lSetup & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture) & ": " & mSetup.BIC
            End If
        End If

        e.Graphics.DrawString(lSetup, FrmFont, Brushes.Black, New RectangleF(0, FooterPos, RightMargin, FooterPos), Center)
        ' The returned rectangle spans the full width from the end of the heading band to 2 units
        ' above the footer rule. For example, with p=275 and the footer at 991, its height is 714.
        Return New Rectangle(0, p, RightMargin, lFooterPos - p - 2)
    End Function

End Class
