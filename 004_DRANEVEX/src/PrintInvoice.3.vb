' Renders invoices from orders for on-screen preview, for PDF creation and for e-mailing as PDF
' attachments. Each public entry point fills mOrders with the orders of one invoice: either a
' single order, or all orders sharing a group invoice number. It then calls InitInvoiceForPrint,
' picks a printer and drives mPrintDocument. Previewing an order that is not yet invoiced does
' several things in turn. It temporarily assigns an invoice number, dates, a KID code, factoring,
' currency and a fee, and gathers matching orders into a group. It then shows the dialog and
' restores every saved value. Shared helpers compute mod-10 and mod-11 check digits and expand
' subscription orders with index-adjusted prices and period dates.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text.RegularExpressions
Imports PELLANOR
Imports C1.C1Pdf
Imports System.ComponentModel

Partial Public Class PrintInvoice

    Private WithEvents mPrintDocument As Printing.PrintDocument

    ''' <summary>
    ''' Moves a date forward by invoiceFrequency months, by 7 × invoiceFrequency days or by
    ''' invoiceFrequency days, depending on the frequency type; for example, Week with 2 adds 14
    ''' days.
    ''' </summary>
    Private Function AddInvoiceFrequency(ByVal iFType As InvoiceFrequencyEnum, ByVal invoiceFrequency As Integer, ByVal dateTime As Date) As Date
        Select Case iFType
            Case InvoiceFrequencyEnum.Month
                Return dateTime.AddMonths(invoiceFrequency)
            Case InvoiceFrequencyEnum.Week
                Return dateTime.AddDays(7 * invoiceFrequency)
            Case InvoiceFrequencyEnum.Day
                Return dateTime.AddDays(invoiceFrequency)
        End Select
    End Function

    ''' <summary>
    ''' Shows a print preview of Orders(Index); the other entries in Orders only matter as
    ''' candidates to join a group invoice with it.
    ''' </summary>
    Public Sub PreviewInvoice(ByVal Orders As SmartList(Of Order), ByVal Index As Integer)
        mErrors.Clear()
        If Not Orders Is Nothing AndAlso Orders.Count > 0 Then
            Using p As New PrintPreviewDialog
                p.StartPosition = FormStartPosition.CenterScreen
                p.Height = My.Computer.Screen.WorkingArea.Height
                p.Width = 900
                p.Name = "Faktura"
                p.PrintPreviewControl.Zoom = 1
                p.PrintPreviewControl.AutoZoom = True


                ' mOrders is reused between calls, so it is emptied before the previewed
                ' orders are added.
                mOrders.Clear()
                ' An order without an invoice number gets temporary invoice data for the
                ' preview, and all of it is undone after the dialog closes.
                If Orders(Index).InvoiceNo = 0 Then
                    ' Subscription orders are previewed through a clone with expanded text and
                    ' index-adjusted prices, so the template order itself is not changed.
                    If Orders(Index).OrderTemplate.InvoiceFrequency <> 0 Then
                        Dim [tO] As Order = MakeSubscriptionOrder(Orders(Index))
                        mOrders.Add([tO])
                    Else
                        mOrders.Add(Orders(Index))
                    End If
                    ' Original values are stored per order object so the loop after ShowDialog
                    ' can put them back; a second Add for the same order would throw.
                    Dim orderDueDates As New Dictionary(Of Order, Date?)
                    Dim orderInvoiceDates As New Dictionary(Of Order, Date?)
                    Dim orderInvoiceFeeAmounts As New Dictionary(Of Order, Decimal)
                    Dim orderInvoiceFeeVats As New Dictionary(Of Order, Decimal)
                    orderDueDates.Add(mOrders(0), mOrders(0).DueDate)
                    orderInvoiceDates.Add(mOrders(0), mOrders(0).InvoiceDate)
                    orderInvoiceFeeAmounts.Add(mOrders(0), mOrders(0).InvoiceFeeAmount)
                    orderInvoiceFeeVats.Add(mOrders(0), mOrders(0).InvoiceFeeVat)

                    mOrders(0).InvoiceDate = mInvoiceDate
                    ' The invoice number comes from the setup's next number, and the KID codes
                    ' below are derived from it, so it must be set before GenerateKid is
                    ' called.
                    mOrders(0).SetInvoiceNo(mSetup.NextInvoiceNo)
                    ' Factoring requires that the customer uses factoring, that a factoring
                    ' layout above zero is chosen and that a factoring bank account is filled
                    ' in.
                    If mOrders(0).Customer.Factoring AndAlso CInt(mSetupFactoring.FactoringLayout) > 0 AndAlso Not String.IsNullOrWhiteSpace(mSetupFactoring.BankAccount) Then
                        mOrders(0).SetFactoring(True)
                    Else
                        mOrders(0).SetFactoring(False)
                    End If
                    ' Factoring invoices use the factoring KID layout and pass False as the
                    ' last argument, while others use the printing setup's layout and its
                    ' OCRMod11 flag.
                    If mOrders(0).Factoring Then
                        mOrders(0).SetKidCode(GenerateKid(mSetupFactoring.KIDLayout, mOrders(0).GetCustomer().CustomerNo, mOrders(0).InvoiceNo, False))
                    Else
                        mOrders(0).SetKidCode(GenerateKid(mSetupPrinting.KidCode, mOrders(0).GetCustomer().CustomerNo, mOrders(0).InvoiceNo, mSetupPrinting.OCRMod11))
                    End If
                    If mOrders(0).GetCustomer().Currency.ID > 0 Then mOrders(0).SetCurrency(mOrders(0).GetCustomer().Currency)
                    If Orders(Index).Customer.GroupInvoice AndAlso Not Orders(Index).NotGroupInvoice Then
                        ' The reference due date is computed from mInvoiceDate, because the
                        ' original orders do not carry the preview invoice date yet.
                        Dim dD As Date
                        If Orders(Index).DueDate.HasValue Then
                            dD = Orders(Index).DueDate.Value
                        ElseIf Orders(Index).PaymentTerm.ID = 0 Then
                            dD = Orders(Index).Customer.PaymentTerm.GetDueDate(mInvoiceDate)
                        Else
                            dD = Orders(Index).PaymentTerm.GetDueDate(mInvoiceDate)
                        End If
                        ' Each other order's due date is computed the same way, so only orders
                        ' falling due on exactly the same day can join the group.
                        For i1 As Integer = 0 To Orders.Count - 1
                            If Index <> i1 Then
                                Dim dD1 As Date
                                If Orders(i1).DueDate.HasValue Then
                                    dD1 = Orders(i1).DueDate.Value
                                ElseIf Orders(i1).PaymentTerm.ID = 0 Then
                                    dD1 = Orders(i1).Customer.PaymentTerm.GetDueDate(mInvoiceDate)
                                Else
                                    dD1 = Orders(i1).PaymentTerm.GetDueDate(mInvoiceDate)
                                End If
                                ' A candidate must be uninvoiced and not excluded from
                                ' grouping. It must then either belong to the same customer
                                ' number, or share with it an invoice customer that uses group
                                ' invoicing while its own customer also uses group invoicing.
                                If Orders(i1).InvoiceNo = 0 AndAlso Not Orders(i1).NotGroupInvoice AndAlso (Orders(Index).Customer.CustomerNo = Orders(i1).Customer.CustomerNo OrElse (Orders(Index).Customer.InvoiceCustomer.ID > 0 AndAlso Orders(Index).Customer.InvoiceCustomer.GroupInvoice AndAlso Orders(Index).Customer.InvoiceCustomer.CustomerNo = Orders(i1).Customer.InvoiceCustomer.CustomerNo AndAlso Orders(i1).Customer.GroupInvoice)) AndAlso dD = dD1 Then
                                    Dim o As Order
                                    If Orders(i1).OrderTemplate.InvoiceFrequency <> 0 Then
                                        o = MakeSubscriptionOrder(Orders(i1))
                                    Else
                                        o = Orders(i1)
                                    End If
                                    ' Values are saved before InvoiceDate is overwritten
                                    ' below; the first order is never added twice, because the
                                    ' Index check above skips it.
                                    orderDueDates.Add(o, o.DueDate)
                                    orderInvoiceDates.Add(o, o.InvoiceDate)
                                    orderInvoiceFeeAmounts.Add(o, o.InvoiceFeeAmount)
                                    orderInvoiceFeeVats.Add(o, o.InvoiceFeeVat)
                                    o.InvoiceDate = mInvoiceDate
                                    mOrders.Add(o)
                                End If
                            End If
                        Next
                    End If
                    ' The due date is taken from the order's payment term, or from the
                    ' customer's term when the order has none (ID 0), counted from the invoice
                    ' date set above.
                    If Not mOrders(0).DueDate.HasValue Then
                        If mOrders(0).PaymentTerm.ID = 0 Then
                            mOrders(0).DueDate = mOrders(0).Customer.PaymentTerm.GetDueDate(mOrders(0).InvoiceDate.Value)
                        Else
                            mOrders(0).DueDate = mOrders(0).PaymentTerm.GetDueDate(mOrders(0).InvoiceDate.Value)
                        End If
                    End If
                    ' Every grouped order takes the first order's due date, invoice number,
                    ' KID code and factoring flag, so they print as one invoice.
                    If mOrders.Count > 1 Then
                        For i1 As Integer = 1 To mOrders.Count - 1
                            mOrders(i1).DueDate = mOrders(0).DueDate
                            mOrders(i1).SetInvoiceNo(mOrders(0).InvoiceNo)
                            mOrders(i1).SetKidCode(mOrders(0).KidCode)
                            mOrders(i1).SetFactoring(mOrders(0).Factoring)
                        Next
                        ' The customer's currency is copied to the grouped orders only when
                        ' the first order has a positive exchange rate.
                        If mOrders(0).ExchangeRate > 0 Then
                            For i1 As Integer = 1 To mOrders.Count - 1
                                mOrders(i1).SetCurrency(mOrders(0).GetCustomer().Currency)
                            Next
                        End If
                    End If

                    Dim totalAmount As Decimal = 0
                    ' Existing fees are zeroed on every order before the net amounts are
                    ' summed, so the fee is decided from scratch for the whole group.
                    If mSetup.AutomaticInvoiceFee Then
                        For i1 As Integer = 0 To mOrders.Count - 1
                            mOrders(i1).InvoiceFeeAmount = 0
                            mOrders(i1).InvoiceFeeVat = 0
                            totalAmount += mOrders(i1).NetAmount
                        Next
                        ' The fee carries the sign of the total: with a fee of 50, a total of
                        ' -300 below the threshold gives -50, and a total of exactly zero
                        ' gives 0.
                        If mOrders(0).Customer.InvoiceFee AndAlso Math.Abs(totalAmount) < mSetup.InvoiceFeeThreshold Then
                            If mOrders.Count > 1 Then
                                ' Sorting by customer number, then order ID, makes the order
                                ' that receives the fee the same one each time.
                                mOrders.Sort(AddressOf SortOrders)
                            End If
                            mOrders(mOrders.Count - 1).InvoiceFeeAmount = mSetup.InvoiceFeeAmount * Math.Sign(totalAmount)
                            mOrders(mOrders.Count - 1).InvoiceFeeVat = New Vat(mSetup.InvoiceFeeVatID).Percentage
                        End If
                    End If
                    ' The total is summed again after the fee step, so the sign test below
                    ' includes any fee that was added.
                    totalAmount = 0
                    For i1 As Integer = 0 To mOrders.Count - 1
                        totalAmount += mOrders(i1).NetAmount
                    Next
                    ' When the net total is negative, every order falls due on its invoice
                    ' date.
                    If totalAmount < 0 Then
                        For Each o As Order In mOrders
                            o.DueDate = o.InvoiceDate
                        Next
                    End If
                    ' With an invoice customer on the first order, all orders are billed to
                    ' that customer; otherwise any previously invoiced customer is cleared.
                    If mOrders(0).Customer.InvoiceCustomer.ID > 0 Then
                        For Each o As Order In mOrders
                            o.SetInvoicedCustomer(mOrders(0).Customer.InvoiceCustomer)
                        Next
                    Else
                        For Each o As Order In mOrders
                            o.SetInvoicedCustomer(Nothing)
                        Next
                    End If
                    InitInvoiceForPrint()

                    ' Printer choice: mPrinter wins if set. Otherwise the normal printer is
                    ' used when invoices go to it and the customer's layout is not WithGiro,
                    ' and the invoice printer is used in all other cases. An empty setup name
                    ' keeps the current printer.
                    If mPrinter Is Nothing Then
                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer().InvoiceLayout = InvoiceLayout.WithGiro Then
                            If Not String.IsNullOrEmpty(mSetup.Printer) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                        Else
                            If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                        End If
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = mPrinter
                    End If
                    ' Setting PrinterName to Nothing makes PrinterSettings fall back to the
                    ' system default printer.
                    If Not mPrintDocument.PrinterSettings.IsValid Then
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If

                    p.Document = mPrintDocument
                    p.Width = p.PrintPreviewControl.PreferredSize.Width + 60
                    ' The print button is hidden because the invoice number and other values
                    ' shown are only temporary and are reset after the dialog.
                    Dim ts As ToolStrip = p.Controls("ToolStrip1")
                    ts.Items("PrintToolStripButton").Available = False
                    p.ShowDialog()


                    ' Restores the saved dates and fees, and clears the invoice number, KID
                    ' code, currency, invoiced customer and factoring flag on every previewed
                    ' order, including subscription clones.
                    For Each o As Order In mOrders
                        o.SetInvoiceNo(0)
                        o.SetInvoicedCustomer(Nothing)
                        o.InvoiceDate = orderInvoiceDates(o)
                        o.DueDate = orderDueDates(o)
                        o.InvoiceFeeAmount = orderInvoiceFeeAmounts(o)
                        o.InvoiceFeeVat = orderInvoiceFeeVats(o)
                        o.SetKidCode(String.Empty)
                        o.SetCurrency(Nothing)
                        o.SetFactoring(False)
                    Next
                Else
                    ' An invoiced group order is shown together with every type-2 order
                    ' carrying the same invoice number, loaded fresh through the SmartList
                    ' filter.
                    If Orders(Index).GroupInvoice Then
                        mOrders = New List(Of Order)(New SmartList(Of Order)("OrderType=2 and InvoiceNo=" & Orders(Index).InvoiceNo))
                    Else
                        mOrders.Add(Orders(Index))
                    End If
                    InitInvoiceForPrint()
                    If mPrinter Is Nothing Then
                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer().InvoiceLayout = InvoiceLayout.WithGiro Then
                            If Not String.IsNullOrEmpty(mSetup.Printer) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                        Else
                            If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                        End If
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = mPrinter
                    End If
                    If Not mPrintDocument.PrinterSettings.IsValid Then
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If
                    p.Document = mPrintDocument
                    p.Width = p.PrintPreviewControl.PreferredSize.Width + 60
                    p.ShowDialog()
                End If
            End Using
        Else
            MessageBox.Show("Ingen ordre å forhåndsvise", "Ingen ordre", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Renders an already invoiced order, or its whole group invoice, into a C1PdfDocument; an
    ''' order with invoice number 0 raises a WarningException.
    ''' </summary>
    Public Function CreatePdf(ByVal order As Order) As C1PdfDocument
        mErrors.Clear

        If order.InvoiceNo = 0
            Throw New WarningException("Kan ikke sende ikke godkjent faktura på mail")
        End If

        If order.GroupInvoice Then
            mOrders = New List(Of Order)(New SmartList(Of Order)("OrderType=2 and InvoiceNo=" & order.InvoiceNo))
        Else
            mOrders.Clear()
            mOrders.Add(order)
        End If
        InitInvoiceForPrint()
        ' PreviewPrintController makes Print render pages into images in memory instead of
        ' sending them to a printer.
        Dim pc As New PreviewPrintController()
        mPrintDocument.PrintController = pc
        If String.IsNullOrEmpty(mPrinter) Then
            If mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer().InvoiceLayout = InvoiceLayout.WithGiro Then
                If Not String.IsNullOrEmpty(mSetup.Printer) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            Else
                If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
            End If
        Else
            mPrintDocument.PrinterSettings.PrinterName = mPrinter
        End If
        ' Exceptions from printing are ignored here, and whatever pages were captured are
        ' still used.
        Try
            mPrintDocument.Print()
        Catch ex As Exception
        End Try

        ' When no page was captured, the function reaches its end without a Return, so the
        ' caller receives Nothing.
        Dim pgs As System.Drawing.Printing.PreviewPageInfo() = pc.GetPreviewPageInfo()
        If pgs.Length > 0 Then
            ' The PDF page size and orientation follow the print document's default page
            ' settings, and each captured page image is drawn to fill a whole PDF page.
            Dim pdf As New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdf.FontType = FontTypeEnum.Embedded
            pdf.DrawImage(pgs(0).Image, pdf.PageRectangle)
            For i As Integer = 1 To pgs.Length - 1
                pdf.NewPage()
                pdf.DrawImage(pgs(i).Image, pdf.PageRectangle)
            Next

            Return pdf
        End If
    End Function


    ''' <summary>
    ''' Turns each invoiced order into a PDF in a temporary file, then sends one e-mail per
    ''' customer with all of that customer's invoices attached; uninvoiced orders are only
    ''' listed in mErrors.
    ''' </summary>
    Public Sub MailInvoice(ByVal orders As SmartList(Of Order))
        mErrors.Clear
        Dim olist As New List(Of Order)(orders)
        Dim i As Integer
        Dim fileInfos As New Dictionary(Of Integer, KeyValuePair(Of List(Of Order), List(Of SimpleMapi.FileInfo)))
        Dim status As JSWC.Status
        status = New JSWC.Status("Genererer faktura for sending pr mail")
        ' A While loop over a copy of the list is used because later entries are removed
        ' inside the loop.
        while i < olist.Count
            If olist(i).InvoiceNo = 0 Then
                mErrors.Add("Ordre nr " & olist(i).ID & " er ikke fakturert ennå")
            Else
                If olist(i).GroupInvoice Then
                    mOrders = New List(Of Order)(New SmartList(Of Order)("OrderType=2 and InvoiceNo=" & olist(i).InvoiceNo))
                    ' After a group invoice is rendered, later entries with the same invoice
                    ' number are removed, so the group is attached only once; going backwards
                    ' keeps the remaining indexes valid.
                    For i1 As Integer = olist.Count - 1 To i + 1 Step -1
                        If olist(i1).InvoiceNo = olist(i).InvoiceNo Then
                            olist.RemoveAt(i1)
                        End If
                    Next
                Else
                    mOrders.Clear()
                    mOrders.Add(olist(i))
                End If
                InitInvoiceForPrint()
                Dim pc As New PreviewPrintController()
                mPrintDocument.PrintController = pc
                If String.IsNullOrEmpty(mPrinter) Then
                    If mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer().InvoiceLayout = InvoiceLayout.WithGiro Then
                        If Not String.IsNullOrEmpty(mSetup.Printer) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                    Else
                        If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                    End If
                Else
                    mPrintDocument.PrinterSettings.PrinterName = mPrinter
                End If
                If Not mPrintDocument.PrinterSettings.IsValid Then
                    mPrintDocument.PrinterSettings.PrinterName = Nothing
                End If
                ' Unlike CreatePdf, a print exception here is not caught and stops the whole
                ' mailing.
                mPrintDocument.Print()
                Dim f As String
                ' GetTempFileName creates an empty file, so the attachment path exists even if
                ' no pages were produced.
                f = Path.GetTempFileName()
                Dim pgs As System.Drawing.Printing.PreviewPageInfo() = pc.GetPreviewPageInfo()
                If pgs.Length > 0 Then
                    Dim pdf As New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                    pdf.FontType = FontTypeEnum.Embedded
                    pdf.DrawImage(pgs(0).Image, pdf.PageRectangle)
                    For i1 As Integer = 1 To pgs.Length - 1
                        pdf.NewPage()
                        pdf.DrawImage(pgs(i1).Image, pdf.PageRectangle)
                    Next

                    pdf.Save(f)
                End If
                Dim fi As SimpleMapi.FileInfo
                ' The attachment name is the document name followed by the invoice number,
                ' e.g. "Faktura_1234.pdf" when the document name is "Faktura".
                fi.FileName = mPrintDocument.DocumentName & "_" & olist(i).InvoiceNo & ".pdf"
                fi.PathName = f
                ' Attachments and orders are grouped by the ID of the customer returned by
                ' GetCustomer, so each customer gets one message.
                If fileInfos.ContainsKey(olist(i).GetCustomer().ID) Then
                    fileInfos(olist(i).GetCustomer().ID).Value.Add(fi)
                    fileInfos(olist(i).GetCustomer().ID).Key.Add(olist(i))
                Else
                    fileInfos.Add(olist(i).GetCustomer().ID, New KeyValuePair(Of List(Of Order), List(Of SimpleMapi.FileInfo))(New List(Of Order)(New Order() {olist(i)}), New List(Of SimpleMapi.FileInfo)(New SimpleMapi.FileInfo() {fi})))
                End If
            End If
            i += 1
        End while
        status.Unload()
        For Each fs As KeyValuePair(Of Integer, KeyValuePair(Of List(Of Order), List(Of SimpleMapi.FileInfo))) In fileInfos
            Dim mailCustomer As New Customer(fs.Key)
            Dim mailAdr As String = String.Empty
            ' The recipient is the invoice e-mail address, then the ordinary address, then the
            ' second address, in that order of preference.
            If mailCustomer.InvoiceEmail <> String.Empty Then
                mailAdr = mailCustomer.InvoiceEmail
            ElseIf mailCustomer.Email <> String.Empty Then
                mailAdr = mailCustomer.Email
            Else
                mailAdr = mailCustomer.Email2
            End If
            SimpleMapi.SendMail(mailAdr, String.Empty, mSetupPrinting.GetEmailInvoiceSubject(mSetup, fs.Value.Key, mPrintDocument.DocumentName), mSetupPrinting.GetEmailInvoiceText(mSetup, fs.Value.Key, mPrintDocument.DocumentName), fs.Value.Value.ToArray)
            ' Temporary PDFs are deleted after sending, and a file that cannot be deleted is
            ' skipped silently.
            For Each fi As SimpleMapi.FileInfo In fs.Value.Value
                Try
                    File.Delete(fi.PathName)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Computes a mod-10 check digit over a string of digits, starting from the rightmost
    ''' digit. Every odd position from the right is doubled and its digits are added, and the
    ''' check digit is 10 minus the last digit of the sum. For example, "12" gives 2×2=4 plus 1,
    ''' a sum of 5, so the check digit is 5.
    ''' </summary>
    Public Shared Function CheckDigit10(ByVal KidCode As String) As String
        Dim weightedSum As Integer
        For i As Integer = 1 To KidCode.length
            If i Mod 2 = 0 Then
                weightedSum += CDbl(Mid(StrReverse(KidCode), i, 1))
            Else
                ' Doubling can give two digits, which are added separately: digit 7 gives 14,
                ' which adds 1 + 4 = 5.
                Dim tempProd As Integer = CInt(Mid(StrReverse(KidCode), i, 1) * 2)
                weightedSum += Int(tempProd/10)
                weightedSum += tempProd mod 10
            End If
        Next

        If Strings.Right(weightedSum.ToString, 1) = "0" Then 'If sum = X0, let checkdigit = 0
            Return 0
        Else
            Return 10 - CInt(Strings.Right(weightedSum.ToString, 1))
        End If

    End Function

    ''' <summary>
    ''' Computes a mod-11 check digit with weights 2 to 7 repeating from the rightmost digit;
    ''' every character must be a digit, or the conversion throws.
    ''' </summary>
    Public Shared Function CheckDigit11(ByVal KidCode As String) As String
        Dim weightListShort As Integer() = {7, 2, 3, 4, 5, 6}
        Dim weightedSum As Integer
        For i As Integer = 1 To KidCode.length
            ' Indexing by i Mod 6 gives weights 2, 3, 4, 5, 6, 7, 2… because position 6 maps
            ' to index 0, which holds 7. For example, "123" gives 3×2 + 2×3 + 1×4 = 16.
            weightedSum += CDbl(Mid(StrReverse(KidCode), i, 1)) * weightListShort(i Mod 6)
        Next

        Dim calc As Integer = weightedSum mod 11

        ' The remainder 16 mod 11 = 5 gives 11 − 5 = "6". A remainder of 1 would need the
        ' two-digit value 10, so "-" is returned instead.
        Select Case calc
            Case 0
                Return "0"
            Case 1
                Return "-"
            Case else
                Return (11 - calc).ToString
        End Select
    End Function

    ''' <summary>
    ''' Builds the printable copy of a subscription order: it clones the order, scales line
    ''' prices by the index change and fills the placeholders in Info.
    ''' </summary>
    Private Function MakeSubscriptionOrder(ByVal Original As Order) As Order
        Dim [tO] As Order = Original.Clone(True)
        ' Prices are scaled only when both index values are positive and differ: IndexStart
        ' 100, IndexStop 103 and a net price of 200 give 206.
        If [tO].IndexStart > 0 AndAlso [tO].IndexStop > 0 AndAlso [tO].IndexStart <> [tO].IndexStop Then
            For Each ol As OrderLine In [tO].OrderLines
                ol.NetPrice = ol.NetPrice * [tO].IndexStop / [tO].IndexStart
            Next
        End If
        ' Must be set before the %D replacement, because DelDateDelegate reads the delivery
        ' date and frequency type from this field.
        mSubscriptionOrder = Original
        [tO].Info = Regex.Replace([tO].Info, "%D([+-][0-9][0-9]*)?", New MatchEvaluator(AddressOf DelDateDelegate))
        [tO].Info = Regex.Replace([tO].Info, "%i", [tO].IndexStart.ToString())
        [tO].Info = Regex.Replace([tO].Info, "%I", [tO].IndexStop.ToString())
        Return [tO]
    End Function

    ''' <summary>
    ''' Turns a %D match into a date string based on the subscription's delivery date, using the
    ''' current culture's short date format, or into a "not given" text when there is no
    ''' delivery date.
    ''' </summary>
    Private Function DelDateDelegate(ByVal m As Match) As String
        Dim d As Date
        ' Matches longer than "%D" carry an offset such as "+2" after the first two
        ' characters, which CInt reads as 2.
        If m.Value.Length > 2 Then
            If mSubscriptionOrder.DeliveryDate.HasValue Then
                Select Case mSubscriptionOrder.OrderTemplate.InvoiceFrequencyType
                    ' For days, the result is the delivery date plus the offset minus one day;
                    ' for weeks, plus 7 × the offset minus one day. For example, "%D+2" weekly
                    ' adds 13 days.
                    Case InvoiceFrequencyEnum.Day
                        d = mSubscriptionOrder.DeliveryDate.Value
                        d = d.AddDays(CInt(m.Value.Substring(2)) - 1)
                        Return d.ToShortDateString()
                    Case InvoiceFrequencyEnum.Week
                        d = mSubscriptionOrder.DeliveryDate.Value
                        d = d.AddDays(7 * CInt(m.Value.Substring(2)) - 1)
                        Return d.ToShortDateString()
                    Case Else
                        d = mSubscriptionOrder.DeliveryDate.Value
                        ' For monthly and other types, the date is the end of the period: a
                        ' delivery date of 1 January with "%D+1" gives 31 January.
                        d = d.AddMonths(CInt(m.Value.Substring(2)))
                        d = d.AddDays(-1)
                        Return d.ToShortDateString()
                End Select
            End If
            Return "<Ikke angitt>"
        Else
            If mSubscriptionOrder.DeliveryDate.HasValue Then
                d = mSubscriptionOrder.DeliveryDate.Value
                Return d.ToShortDateString()
            Else
                Return "<Ikke angitt>"
            End If
        End If
    End Function

    ''' <summary>
    ''' Prints the given number of copies, on the named printer when one is given; a count of
    ''' zero or less prints nothing, and counts beyond the Short range make CShort throw.
    ''' </summary>
    Private Sub PrintCopies(ByVal Printer As String, ByVal Copies As Integer)
        If Copies > 0 Then
            If Not String.IsNullOrEmpty(Printer) Then mPrintDocument.PrinterSettings.PrinterName = Printer
            mPrintDocument.PrinterSettings.Copies = CShort(Copies)
            mPrintDocument.Print()
        End If
    End Sub

    ''' <summary>
    ''' Orders by customer number first and by order ID when the customer numbers are equal.
    ''' </summary>
    Private Function SortOrders(ByVal x As Order, ByVal y As Order) As Integer
        Dim result As Integer = x.Customer.CustomerNo.CompareTo(y.Customer.CustomerNo)
        If result = 0 Then
            Return x.ID.CompareTo(y.ID)
        Else
            Return result
        End If
    End Function

End Class
