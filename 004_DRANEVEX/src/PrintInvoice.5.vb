' Draws the fixed-layout page header of an invoice or credit note and returns the vertical
' position where the line rows should start. mPrintHeader reads the first order in mOrders for
' nearly every value. It reads the company data from mSetup and the layout switches from
' mSetupPrinting. It relies on the fonts, the Right format and the column position and width
' fields already being set before it is called. The header is drawn in fixed zones: logo and
' company block top left, contact lines at x 280, references at x 530/600, invoice number block,
' customer address at x 19, then a delivery line at y 230 and the column title band from y 250.
Imports System.Globalization
Imports PELLANOR

Partial Public Class PrintInvoice
#Region "Private Fields"

#End Region
    ''' <summary>
    ''' Uses hard-coded page coordinates in the Graphics' current units, resetting Top to fixed
    ''' values between zones so that each zone starts at a known height whatever the previous zone
    ''' used. Returns the y just below the column title band plus 5.
    ''' </summary>
    Private Function mPrintHeader(e As Printing.PrintPageEventArgs, RightMargin As Single, Culture As CultureInfo) As Integer
        Dim Top As Integer = 0
        Dim Bottom As Integer = 80
        Dim w As Integer
        Dim h As Integer
        Dim l As Integer
        Dim PicLogo As Image
        Dim X As Integer

        PicLogo = mSetup.Logo
        ' An order template logo, when present, replaces the company logo from setup.
        If mOrders(0).OrderTemplate.Logo IsNot Nothing Then
            PicLogo = mOrders(0).OrderTemplate.Logo
        End If

        If PicLogo IsNot Nothing Then

            ' The logo is scaled to 80 high, keeping its aspect ratio, unless that would be wider
            ' than 260. Example: a 400x100 logo gives w=320, so w becomes 260 and the height drops
            ' to 260*100/400=65.
            w = CInt((Bottom * PicLogo.Width) / PicLogo.Height)
            If w > 260 Then
                w = 260
                Bottom = CInt((w * PicLogo.Height) / PicLogo.Width)
            End If
            h = Bottom
            l = 0
            e.Graphics.DrawImage(PicLogo, New RectangleF(l, Top, w, h))

            ' With a logo, the company name and address go at x 280 beside it, and the contact
            ' lines below continue from the resulting Top.
            e.Graphics.DrawString(mSetup.Name, LrgFont, Brushes.Black, 280, Top)
            Top = CInt(Top + LrgFont.GetHeight(e.Graphics))
            If mSetup.Name2 <> String.Empty Then
                e.Graphics.DrawString(mSetup.Name2, StdFont, Brushes.Black, 280, Top)
                Top = CInt(Top + StdFont.GetHeight(e.Graphics))
            End If

            e.Graphics.DrawString(mSetup.MailingAddress, StdFont, Brushes.Black, 280, Top)
            Top = CInt(Top + StdFont.GetHeight(e.Graphics))
            e.Graphics.DrawString(mSetup.MailingZip & "  " & mSetup.MailingCity, StdFont, Brushes.Black, 280, Top)
            Top = CInt(Top + (StdFont.GetHeight(e.Graphics) + 5))

        Else
            ' Without a logo, the name and address sit at x 0. Top is then reset to 0 so that the
            ' contact lines start at the top of the column at x 280, beside the address.
            e.Graphics.DrawString(mSetup.Name, LrgFont, Brushes.Black, 0, Top)
            Top = CInt(Top + LrgFont.GetHeight(e.Graphics))
            If mSetup.Name2 <> String.Empty Then
                e.Graphics.DrawString(mSetup.Name2, StdFont, Brushes.Black, 0, Top)
                Top = CInt(Top + StdFont.GetHeight(e.Graphics))
            End If

            e.Graphics.DrawString(mSetup.MailingAddress, StdFont, Brushes.Black, 0, Top)
            Top = CInt(Top + StdFont.GetHeight(e.Graphics))
            e.Graphics.DrawString(mSetup.MailingZip & "  " & mSetup.MailingCity, StdFont, Brushes.Black, 0, Top)

            Top = 0
        End If

        If mSetup.Telephone <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), SmlFont, Brushes.Black, 280, Top)
            e.Graphics.DrawString(mSetup.Telephone, SmlFont, Brushes.Black, 360, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
        End If

        If mSetup.Telefax <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture), SmlFont, Brushes.Black, 280, Top)
            e.Graphics.DrawString(mSetup.Telefax, SmlFont, Brushes.Black, 360, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
        End If
        If mSetup.CompanyNo <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture), SmlFont, Brushes.Black, 280, Top)
            ' The company number is measured with a 160 wide limit so that it can wrap. Top then
            ' advances by the measured height, which may cover more than one line.
            Dim size As SizeF = e.Graphics.MeasureString(mSetup.CompanyNo, SmlFont, 160)
            e.Graphics.DrawString(mSetup.CompanyNo, SmlFont, Brushes.Black, New RectangleF(360, Top, size.Width, size.Height))
            Top = CInt(Top + size.Height)
        End If
        ' Bank details (IBAN, BIC) are printed only when the first order is not marked for
        ' factoring.
        If mOrders(0).Factoring = False Then
            If mSetup.IBAN <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture), SmlFont, Brushes.Black, 280, Top)
                e.Graphics.DrawString(mSetup.IBAN, SmlFont, Brushes.Black, 360, Top)
                Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
            End If
            If mSetup.BIC <> String.Empty Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture), SmlFont, Brushes.Black, 280, Top)
                e.Graphics.DrawString(mSetup.BIC, SmlFont, Brushes.Black, 360, Top)
                Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
            End If
        End If
        If mSetup.CompanyEmail <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Email", Culture), SmlFont, Brushes.Black, 280, Top)
            e.Graphics.DrawString(mSetup.CompanyEmail, SmlFont, Brushes.Black, 360, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
        End If

        If mSetup.CompanyWeb <> String.Empty Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Web", Culture), SmlFont, Brushes.Black, 280, Top)
            e.Graphics.DrawString(mSetup.CompanyWeb, SmlFont, Brushes.Black, 360, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
        End If

        ' The reference column always starts at y 110, whatever height the contact lines reached.
        Top = 110
        ' A single order gets the full reference block. Several orders get only the payment term
        ' and customer number, since the per-order values would differ.
        If mOrders.Count = 1 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", Culture), SmlFont, Brushes.Black, 530, Top)
            e.Graphics.DrawString(CStr(mOrders(0).ID), SmlFont, Brushes.Black, 600, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))


            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderDate", Culture), SmlFont, Brushes.Black, 530, Top)
            e.Graphics.DrawString(mOrders(0).OrderDate.ToString("d", Culture), SmlFont, Brushes.Black, 600, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture), SmlFont, Brushes.Black, 530, Top)
            ' A department with a positive ID adds its number after the employee name, for example
            ' "Name / 12". It also adds a Department line further down.
            If mOrders(0).Department.ID > 0 Then
                e.Graphics.DrawString(mOrders(0).Employee.Name & " / " & mOrders(0).Department.DepartmentNo, SmlFont, Brushes.Black, 600, Top)
            Else
                e.Graphics.DrawString(mOrders(0).Employee.Name, SmlFont, Brushes.Black, 600, Top)
            End If
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))


            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", Culture), SmlFont, Brushes.Black, 530, Top)
            e.Graphics.DrawString(mOrders(0).YourRef, SmlFont, Brushes.Black, 600, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture), SmlFont, Brushes.Black, 530, Top)
            e.Graphics.DrawString(mOrders(0).Reference, SmlFont, Brushes.Black, 600, Top)
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))

            If mManualDueDate = False Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), SmlFont, Brushes.Black, 530, Top)
                e.Graphics.DrawString(mOrders(0).Customer.PaymentTerm.Name, SmlFont, Brushes.Black, 600, Top)
                Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
            End If

            If mOrders(0).Department.ID > 0 Then


                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture), SmlFont, Brushes.Black, 530, Top)
                e.Graphics.DrawString(mOrders(0).Department.Name, SmlFont, Brushes.Black, 600, Top)
                Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
            End If


            ' Project lines need a positive project ID and must not be turned off by
            ' NoInvoiceProjectInfo. The project name is drawn in bold at x 300, clipped to a 300
            ' wide box one bold line high.
            If mOrders(0).Project.ID > 0 AndAlso mSetupPrinting.NoInvoiceProjectInfo = False Then

                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture), SmlFont, Brushes.Black, 530, Top)
                e.Graphics.DrawString(CStr(mOrders(0).Project.ProjectNo), SmlFont, Brushes.Black, 600, Top)
                e.Graphics.DrawString(mOrders(0).Project.Name, BldFont, Brushes.Black, New RectangleF(300, Top, 300, BldFont.GetHeight(e.Graphics)))

                Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
            End If

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), SmlFont, Brushes.Black, 530, Top)
            ' PhoneOnInvoice appends the localized phone label and the customer's phone in
            ' parentheses after the customer number.
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(mOrders.Item(0).GetCustomer().CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders.Item(0).GetCustomer().Phone), SmlFont, Brushes.Black, 600, Top)
            Else
                e.Graphics.DrawString(CStr(mOrders(0).GetCustomer().CustomerNo), SmlFont, Brushes.Black, 600, Top)
            End If

            ' Only the single-order branch advances Top here, which does not matter because Top is
            ' reassigned before the address block.
            Top = CInt(Top + SmlFont.GetHeight(e.Graphics))

        Else
            If mManualDueDate = False Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PaymentTerm", Culture), SmlFont, Brushes.Black, 530, Top)
                e.Graphics.DrawString(mOrders(0).Customer.PaymentTerm.Name, SmlFont, Brushes.Black, 600, Top)
                Top = CInt(Top + SmlFont.GetHeight(e.Graphics))
            End If


            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), SmlFont, Brushes.Black, 530, Top)
            If mSetupPrinting.PhoneOnInvoice Then
                e.Graphics.DrawString(mOrders.Item(0).GetCustomer().CustomerNo & String.Format(" ({0} {1})", My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture), mOrders.Item(0).GetCustomer().Phone), SmlFont, Brushes.Black, 600, Top)
            Else
                e.Graphics.DrawString(CStr(mOrders(0).GetCustomer().CustomerNo), SmlFont, Brushes.Black, 600, Top)
            End If
        End If

        ' MoveInvoiceNo moves the title, number, invoice date and due date from the top right (x
        ' 530, y 20 to 64) to the middle (x 280, y 125 to 175). A negative mAmount uses the credit
        ' note title in either place.
        If mSetupPrinting.MoveInvoiceNo Then
            If mAmount < 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture), LrgFont, Brushes.Black, 280, 125)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture), LrgFont, Brushes.Black, 280, 125)
            End If
            e.Graphics.DrawString(CStr(mOrders(0).InvoiceNo), LrgFont, Brushes.Black, 400, 125)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CurrentDate", Culture), LrgFont, Brushes.Black, 280, 150)
            ' Both InvoiceDate and DueDate are read through .Value, so both are expected to be set
            ' when the header is printed.
            e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 380, 150)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", Culture), LrgFont, Brushes.Black, 280, 175)
            e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 380, 175)

        Else
            If mAmount < 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CreditNote", Culture), LrgFont, Brushes.Black, 530, 20)
            Else
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", Culture), LrgFont, Brushes.Black, 530, 20)
            End If

            e.Graphics.DrawString(CStr(mOrders(0).InvoiceNo), LrgFont, Brushes.Black, 630, 20)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CurrentDate", Culture), LrgFont, Brushes.Black, 530, 42)
            e.Graphics.DrawString(mOrders(0).InvoiceDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 630, 42)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", Culture), LrgFont, Brushes.Black, 530, 64)
            e.Graphics.DrawString(mOrders(0).DueDate.Value.ToString("d", Culture), LrgFont, Brushes.Black, 630, 64)

        End If

        ' The address block start is offset by the top margin. Example: MarginBounds.Top 100 and a
        ' StdFont height of 15 give Top 42 for the customer number line, so the name line lands at
        ' 57.
        Top = CInt(157 - e.MarginBounds.Top - StdFont.GetHeight(e.Graphics))
        e.Graphics.DrawString(CStr(mOrders(0).GetCustomer.CustomerNo), StdFont, Brushes.Black, 19, Top)
        Top = CInt(Top + StdFont.GetHeight(e.Graphics))


        ' The e-invoice image and barcode are added only when a subscription number is configured.
        ' Afterwards, Top moves down 32 so that the customer name clears them.
        If mSetupPrinting.EASubscriptionNo > 0 Then
            e.Graphics.DrawImage(My.Resources.Resources.EA, 19, Top, 59.05512F, 31.496063F)

            ' On a custom printer resolution whose X is not a multiple of 100, the barcode is
            ' built at device resolution. Otherwise it is drawn at module width 1 at (85, Top+9).
            If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                ' New style printing
                X = CInt(e.Graphics.DpiX / 100)
                ' The barcode text is "2", the subscription number padded to four digits, the
                ' service level, "0" and the customer number. Example: subscription 42, level 1
                ' and customer 1001 give "20042101001".
                Dim Bmp As Bitmap = Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CStr(mSetupPrinting.EAServiceLevel) & "0" & mOrders(0).Customer.CustomerNo, 31, X, False, False)
                ' Matching the bitmap's resolution to the device makes DrawImage at a point map
                ' one bitmap pixel to one device pixel.
                Bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                ' Multiplying by 100/dpi*X keeps the position close to the old-style (85, Top+9).
                ' Example: DpiX 203 and X 2 give a factor of 200/203, so x is about 83.7.
                e.Graphics.DrawImage(Bmp, New PointF(100 / e.Graphics.DpiX * 85 * X, 100 / e.Graphics.DpiY * (Top + 9) * X))
            Else
                ' Old style printing
                e.Graphics.DrawImage(Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & CStr(mSetupPrinting.EAServiceLevel) & "0" & mOrders(0).Customer.CustomerNo, 31, 1, False, False), 85, Top + 9)
            End If

            Top += 32
        End If

        e.Graphics.DrawString(mOrders(0).GetCustomer().Name, StdFont, Brushes.Black, 19, Top)
        Top = CInt(Top + StdFont.GetHeight(e.Graphics))
        ' The contact line, prefixed "V/", is printed only when the customer is flagged for it and
        ' a contact is filled in.
        If mOrders(0).GetCustomer.ContactOnInvoice AndAlso mOrders(0).GetCustomer.Contact <> String.Empty Then
            e.Graphics.DrawString("V/" & mOrders(0).GetCustomer.Contact, StdFont, Brushes.Black, 19, Top)
            Top = CInt(Top + StdFont.GetHeight(e.Graphics))
        End If

        e.Graphics.DrawString(mOrders(0).GetCustomer().MailingAddress, StdFont, Brushes.Black, 19, Top)
        Top = CInt(Top + StdFont.GetHeight(e.Graphics))
        If mOrders(0).GetCustomer().MailingAddress2 <> String.Empty Then
            e.Graphics.DrawString(mOrders(0).GetCustomer().MailingAddress2, StdFont, Brushes.Black, 19, Top)
            Top = CInt(Top + StdFont.GetHeight(e.Graphics))
        End If
        e.Graphics.DrawString(mOrders(0).GetCustomer().MailingZip & "  " & mOrders(0).GetCustomer().MailingCity, StdFont, Brushes.Black, 19, Top)
        Top = CInt(Top + StdFont.GetHeight(e.Graphics))
        ' Top is not advanced after the country, because everything below uses fixed coordinates.
        e.Graphics.DrawString(mOrders(0).GetCustomer().MailingCountry.Name, StdFont, Brushes.Black, 19, Top)

        ' The page label is drawn with the Right format in a 120 wide box that ends at
        ' RightMargin, at y 235.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", Culture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(RightMargin - 120, 235, 120, SmlFont.Height), Right)
        ' The ordered-by line goes just above y 230, so it sits directly above the delivery line.
        ' It appears only when an invoiced customer is set and the header is not for several
        ' customers.
        If mOrders(0).InvoicedCustomer.ID > 0 AndAlso mMultipleCustomers = False Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderedBy", Culture) & " " & mOrders(0).Customer.CustomerNo & " " & mOrders(0).Customer.Name, SmlFont, Brushes.Black, 0, 230 - SmlFont.GetHeight(e.Graphics))
        End If
        If mOrders.Count = 1 Then
            Dim t As String

            ' Without a delivery name, the localized "same as invoice address" text is used.
            ' Otherwise the non-empty address parts are joined with ", ". Example: name A,
            ' address1 B, empty zip and city C give "A, B,  C" after the label.
            If mOrders(0).DeliveryName <> String.Empty Then
                t = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveredTo", Culture) & " " & mOrders(0).DeliveryName
                If mOrders(0).DeliveryAddress1 <> String.Empty Then
                    t &= ", " & mOrders(0).DeliveryAddress1
                End If
                If mOrders(0).DeliveryAddress2 <> String.Empty Then
                    t &= ", " & mOrders(0).DeliveryAddress2
                End If
                If mOrders(0).DeliveryZip <> String.Empty OrElse mOrders(0).DeliveryCity <> String.Empty Then
                    t &= ", " & mOrders(0).DeliveryZip & " " & mOrders(0).DeliveryCity
                End If
            Else
                t = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DeliveryAddressEqualsInvoiceAddress", Culture)
            End If

            If (mOrders(0).DeliveryDate IsNot Nothing) Then
                ' The delivery date format comes from CustomFormats with "d" as the default. No
                ' Culture is passed, so it is formatted with the current culture rather than the
                ' printout culture.
                t &= " (" & mOrders(0).DeliveryDate.Value.ToString(CustomFormats.GetCustomFormat("DRANEVEX.Order", "DeliveryDate", "d")) & ")"

            End If


            e.Graphics.DrawString(t, SmlFont, Brushes.Black, 0, 230)
        End If


        ' The column title band always starts at y 250: a rule, then a beige band one
        ' StdFont.Height tall, with the titles on it.
        Top = 250
        e.Graphics.DrawLine(Pens.Black, 0, Top, RightMargin, Top)
        Top += 1
        e.Graphics.FillRectangle(Brushes.Beige, 0, Top, RightMargin, StdFont.Height)

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont, Brushes.Black, mArticleNoPos, Top)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont, Brushes.Black, mDescriptionPos, Top)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(mCountPos, Top, mCountWidth, StdFont.GetHeight(e.Graphics)), Right)
        ' The discount title appears only when a discount column width has been set.
        If mDiscountWidth > 0 Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont, Brushes.Black, New RectangleF(mDiscountPos, Top, mDiscountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If
        ' Tax-inclusive price and amount titles are used when either the print setup or the
        ' customer asks for invoicing with VAT.
        If mSetupPrinting.InvoiceWithVat OrElse mOrders(0).GetCustomer.InvoiceWithVat Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, Top, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, Top, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
        Else
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont, Brushes.Black, New RectangleF(mPricePos, Top, mPriceWidth, StdFont.GetHeight(e.Graphics)), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont, Brushes.Black, New RectangleF(mAmountPos, Top, mAmountWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If
        ' The VAT column title is drawn only when that column has a position above 0.
        If mVatPos > 0 Then
            e.Graphics.DrawString("M", StdFont, Brushes.Black, New RectangleF(mVatPos, Top, mVatWidth, StdFont.GetHeight(e.Graphics)), Right)
        End If

        ' A closing rule goes under the titles, and 5 more units of space give the returned
        ' starting y for the first line row.
        Top = CInt(Top + StdFont.GetHeight(e.Graphics))
        e.Graphics.DrawLine(Pens.Black, 0, Top, RightMargin, Top)
        Top += 5

        Return Top
    End Function


End Class
