' Builds invoices from orders and delivers them as a print preview, as PDF documents or as e-mail
' attachments. Every path fills the shared mOrders list first, then calls InitInvoiceForPrint,
' then picks a printer and prints mPrintDocument, so mOrders must hold the final orders before
' InitInvoiceForPrint runs. For an uninvoiced order, PreviewInvoice temporarily stamps it and any
' orders grouped with it with a shared invoice number, dates, KID, fee and currency. It shows the
' preview and then writes the saved values back. CreatePdf and MailInvoice print through a
' PreviewPrintController and turn each captured page image into one PDF page. CheckDigit10 and
' CheckDigit11 compute a single check character from a digit string.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO

Partial Public Class PrintInvoice

    ''' <summary>
    ''' Moves dateTime forward by invoiceFrequency units of the chosen period; Week multiplies by
    ''' seven, so Week with 2 adds 14 days. A negative count moves backwards.
    ''' </summary>
    Private Function AddInvoiceFrequency(ByVal iFType As InvoiceFrequencyEnum, ByVal invoiceFrequency As Integer, ByVal dateTime As DateTime) As DateTime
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
    ''' Shows one invoice preview for Orders(Index); other entries in Orders matter only when they
    ''' can be grouped into the same uninvoiced invoice. The dialog lives in a Using block and is
    ''' disposed after ShowDialog returns.
    ''' </summary>
    Public Sub PreviewInvoice(ByVal Orders As PELLANOR.SmartList(Of Order), ByVal Index As Integer)
        mErrors.Clear()
        If Orders Is Nothing OrElse Orders.Count <= 0 Then
            MessageBox.Show("Ingen ordre å forhåndsvise", "Ingen ordre", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Using PreviewDialog As New PrintPreviewDialog
                PreviewDialog.StartPosition = FormStartPosition.CenterScreen
                PreviewDialog.Height = My.Computer.Screen.WorkingArea.Height
                PreviewDialog.Width = 900
                PreviewDialog.Name = "Faktura"
                PreviewDialog.PrintPreviewControl.Zoom = 1
                PreviewDialog.PrintPreviewControl.AutoZoom = True

                ' mOrders is shared with InitInvoiceForPrint and the print code, so it is emptied
                ' before this preview fills it.
                mOrders.Clear()
                ' Reason for Step 1 and 2 below:
                ' If this order should be invoiced together with other orders,
                ' the invoice dates of all these orders must be set temporary
                ' while printing - and then set back to null after printing.
                If Orders(Index).InvoiceNo = 0 Then
                    '___ Step 1                                                                 
                    If Orders(Index).OrderTemplate.InvoiceFrequency <> False Then
                        ' A subscription order is replaced by a clone, so the temporary stamping
                        ' and the restore loop act on the clone and leave the caller's order
                        ' untouched.
                        Dim so As Order = MakeSubscriptionOrder(Orders(Index))
                        mOrders.Add(so)
                    Else
                        mOrders.Add(Orders(Index))
                    End If
                    ' These dictionaries keep each order's values from before the preview, keyed
                    ' by the order object, and the loop after ShowDialog reads them back.
                    ' Dictionary.Add throws if the same object is added twice.
                    Dim OrderDueDate As New Dictionary(Of Order, Date?)
                    Dim OrderInvoiceDate As New Dictionary(Of Order, Date?)
                    Dim Amount As New Dictionary(Of Order, Decimal)
                    Dim Vat As New Dictionary(Of Order, Decimal)
                    OrderDueDate.Add(mOrders(0), mOrders(0).DueDate)
                    OrderInvoiceDate.Add(mOrders(0), mOrders(0).InvoiceDate)
                    Amount.Add(mOrders(0), mOrders(0).InvoiceFeeAmount)
                    Vat.Add(mOrders(0), mOrders(0).InvoiceFeeVat)

                    ' Every grouped order gets this same mInvoiceDate, so due dates computed from
                    ' it below agree across the invoice.
                    mOrders(0).InvoiceDate = mInvoiceDate
                    mOrders(0).SetInvoiceNo(mSetup.NextInvoiceNo)
                    ' Factoring is used only when the customer is marked for it, a factoring
                    ' layout is set and a factoring bank account is filled in; otherwise it is
                    ' cleared explicitly.
                    If mOrders(0).Customer.Factoring AndAlso mSetupFactoring.FactoringLayout > 0 AndAlso Not String.IsNullOrWhiteSpace(mSetupFactoring.BankAccount) Then
                        mOrders(0).SetFactoring(True)
                    Else
                        mOrders(0).SetFactoring(False)
                    End If
                    If mOrders(0).Factoring Then
                        ' Factoring KIDs use the factoring KID layout and always pass False as the
                        ' last argument. Normal KIDs use the printing setup's layout and its
                        ' OCRMod11 flag.
                        mOrders(0).SetKidCode(GenerateKid(mSetupFactoring.KIDLayout, mOrders(0).GetCustomer.CustomerNo, mOrders(0).InvoiceNo, False))
                    Else
                        mOrders(0).SetKidCode(GenerateKid(mSetupPrinting.KidCode, mOrders(0).GetCustomer.CustomerNo, mOrders(0).InvoiceNo, mSetupPrinting.OCRMod11))
                    End If
                    ' The currency is set only for a customer currency with ID above zero;
                    ' otherwise the order keeps its current currency until the restore loop sets
                    ' it to Nothing.
                    If mOrders(0).GetCustomer.Currency.ID > 0 Then
                        mOrders(0).SetCurrency(mOrders(0).GetCustomer.Currency)
                    End If
                    '___ End step 1                    

                    '___ Step 2                
                    ' If this order should be invoiced together with other orders
                    ' add these other orders here. Remember to also set the
                    ' invoice dates of these orders before printing. 
                    ' All dates will be reset after printing.
                    ' --------------------------------------------------------------
                    If Orders(Index).Customer.GroupInvoice AndAlso Orders(Index).NotGroupInvoice = False Then
                        ' Due date priority: the order's own DueDate, else its payment term when
                        ' that term has a nonzero ID, else the customer's payment term, each
                        ' counted from mInvoiceDate.
                        Dim IndexOrderDueDate As Date
                        If Orders(Index).DueDate.HasValue Then
                            IndexOrderDueDate = Orders(Index).DueDate
                        ElseIf Orders(Index).PaymentTerm.ID = 0 Then
                            IndexOrderDueDate = Orders(Index).Customer.PaymentTerm.GetDueDate(mInvoiceDate)
                        Else
                            IndexOrderDueDate = Orders(Index).PaymentTerm.GetDueDate(mInvoiceDate)
                        End If

                        ' Scans every other order in the list; Index itself is skipped because it
                        ' is already mOrders(0).
                        For I As Integer = 0 To Orders.Count - 1
                            If Index = I Then Continue For
                            Dim IOrderDueDate As Date
                            If Orders(I).DueDate.HasValue Then
                                IOrderDueDate = Orders(I).DueDate
                            ElseIf Orders(I).PaymentTerm.ID = 0 Then
                                IOrderDueDate = Orders(I).Customer.PaymentTerm.GetDueDate(mInvoiceDate)
                            Else
                                IOrderDueDate = Orders(I).PaymentTerm.GetDueDate(mInvoiceDate)
                            End If
                            ' Only uninvoiced orders that are not excluded from grouping can join.
                            If Orders(I).InvoiceNo = 0 AndAlso Orders(I).NotGroupInvoice = False Then
                                ' A candidate joins when it has the same customer number. It can
                                ' also join when the index order's customer has a grouping invoice
                                ' customer (ID above zero) with the same customer number as the
                                ' candidate's invoice customer, and the candidate's customer also
                                ' groups invoices.
                                If Orders(Index).Customer.CustomerNo = Orders(I).Customer.CustomerNo OrElse (Orders(Index).Customer.InvoiceCustomer.ID > 0 AndAlso Orders(Index).Customer.InvoiceCustomer.GroupInvoice AndAlso Orders(Index).Customer.InvoiceCustomer.CustomerNo = Orders(I).Customer.InvoiceCustomer.CustomerNo AndAlso Orders(I).Customer.GroupInvoice) Then
                                    ' Due dates must match exactly; an order due on the 15th and
                                    ' one due on the 30th become separate invoices even for the
                                    ' same customer.
                                    If Date.Compare(IndexOrderDueDate, IOrderDueDate) = 0 Then
                                        Dim o As Order
                                        If Orders(I).OrderTemplate.InvoiceFrequency <> False Then
                                            o = MakeSubscriptionOrder(Orders(I))
                                        Else
                                            o = Orders(I)
                                        End If

                                        ' Values are saved before InvoiceDate is overwritten so
                                        ' the restore loop can put them back. The invoice number,
                                        ' KID and factoring are copied from mOrders(0) in step 3.
                                        OrderDueDate.Add(o, o.DueDate)
                                        OrderInvoiceDate.Add(o, o.InvoiceDate)
                                        Amount.Add(o, o.InvoiceFeeAmount)
                                        Vat.Add(o, o.InvoiceFeeVat)
                                        o.InvoiceDate = mInvoiceDate
                                        mOrders.Add(o)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    '___ End step 2                                        

                    '___ Step 3 
                    ' Update all orders when finished all calculations in step 1 and 2
                    If mOrders(0).DueDate Is Nothing Then
                        ' Runs only when the first order had no stored due date. The term is
                        ' chosen as in step 2 but counted from the first order's InvoiceDate,
                        ' which step 1 set to mInvoiceDate.
                        If mOrders(0).PaymentTerm.ID = 0 Then
                            mOrders(0).DueDate = mOrders(0).Customer.PaymentTerm.GetDueDate(mOrders(0).InvoiceDate)
                        Else
                            mOrders(0).DueDate = mOrders(0).PaymentTerm.GetDueDate(mOrders(0).InvoiceDate)
                        End If
                    End If
                    ' All grouped orders copy the first order's due date, invoice number, KID and
                    ' factoring flag, so the printed invoice shows one set of payment details.
                    If mOrders.Count > 1 Then
                        For I As Integer = 1 To mOrders.Count - 1
                            mOrders(I).DueDate = mOrders(0).DueDate
                            mOrders(I).SetInvoiceNo(mOrders(0).InvoiceNo)
                            mOrders(I).SetKidCode(mOrders(0).KidCode)
                            mOrders(I).SetFactoring(mOrders(0).Factoring)
                        Next
                        ' A positive exchange rate on the first order means step 1 set a currency,
                        ' so the same customer currency is copied to the rest.
                        If mOrders(0).ExchangeRate > 0.0 Then
                            For I As Integer = 1 To mOrders.Count - 1
                                mOrders(I).SetCurrency(mOrders(0).GetCustomer.Currency)
                            Next
                        End If
                    End If
                    '___ End Step 3

                    Dim TotalOrderNetAmount As Decimal = 0

                    '___ Invoice Fee 
                    If mSetup.AutomaticInvoiceFee = True Then
                        ' With automatic fees, any existing fee on the grouped orders is cleared
                        ' first, so at most one fee is added for the whole invoice.
                        For I As Integer = 0 To mOrders.Count - 1
                            mOrders(I).InvoiceFeeAmount = 0
                            mOrders(I).InvoiceFeeVat = 0
                            TotalOrderNetAmount += mOrders(I).NetAmount
                        Next

                        ' Example: with a threshold of 1000, a total of 400 or -400 gets a fee;
                        ' 1500 does not. The sign follows the total, so a credit of -400 gets a
                        ' negative fee, and a total of exactly 0 gets a fee of 0.
                        If mOrders(0).Customer.InvoiceFee AndAlso Math.Abs(TotalOrderNetAmount) < mSetup.InvoiceFeeThreshold Then
                            If mOrders.Count > 1 Then
                                ' After sorting with SortOrders, the fee and its VAT percentage go
                                ' on whichever order ends up last.
                                mOrders.Sort(AddressOf SortOrders)
                            End If
                            mOrders(mOrders.Count - 1).InvoiceFeeAmount = mSetup.InvoiceFeeAmount * Math.Sign(TotalOrderNetAmount)
                            mOrders(mOrders.Count - 1).InvoiceFeeVat = New Vat(mSetup.InvoiceFeeVatID).Percentage
                        End If
                    End If
                    '___ End Invoice Fee

                    TotalOrderNetAmount = 0
                    ' The total is summed again after the fee step; a negative result marks a
                    ' credit note.
                    For I As Integer = 0 To mOrders.Count - 1
                        TotalOrderNetAmount += mOrders(I).NetAmount
                    Next

                    ' If netto total (or total for balance) is less than zero we are crediting. Crediting = due date should always be invoice date (See case 27012).
                    If TotalOrderNetAmount < 0 Then
                        ' For a credit note the due date is set to the invoice date on every
                        ' grouped order.
                        For Each Order In mOrders
                            Order.DueDate = Order.InvoiceDate
                        Next
                    End If

                    ' Either every order points to the first order's invoice customer, or every
                    ' order has it cleared, so a stale value from an earlier call is not printed.
                    If mOrders(0).Customer.InvoiceCustomer.ID > 0 Then
                        For Each Order In mOrders
                            Order.SetInvoicedCustomer(mOrders(0).Customer.InvoiceCustomer)
                        Next
                    Else
                        For Each Order In mOrders
                            Order.SetInvoicedCustomer(Nothing)
                        Next
                    End If

                    ' Called only after mOrders holds its final orders and values.
                    InitInvoiceForPrint()

                    ' mPrinter, when set, wins. Otherwise the normal printer is used when the
                    ' setup sends invoices there and the customer layout is not WithGiro, and the
                    ' invoice printer is used in all other cases. An empty setup name leaves the
                    ' current printer name as it is.
                    If mPrinter Is Nothing Then
                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                            If Not String.IsNullOrEmpty(mSetup.Printer) Then
                                mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                            End If
                        Else
                            If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then
                                mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                            End If
                        End If
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = mPrinter
                    End If
                    ' Setting PrinterName to Nothing makes PrinterSettings fall back to the system
                    ' default printer.
                    If mPrintDocument.PrinterSettings.IsValid = False Then
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If

                    PreviewDialog.Document = mPrintDocument
                    ' The width is taken again after the document is attached, so the dialog fits
                    ' the rendered page plus a margin.
                    PreviewDialog.Width = PreviewDialog.PrintPreviewControl.PreferredSize.Width + 60
                    ' The Print button is hidden for this uninvoiced preview, so a page with a
                    ' temporary invoice number cannot be printed from the dialog. This relies on
                    ' the dialog's internal control names ToolStrip1 and PrintToolStripButton.
                    DirectCast(PreviewDialog.Controls.Item("ToolStrip1"), ToolStrip).Items.Item("PrintToolStripButton").Available = False
                    PreviewDialog.ShowDialog()

                    ' Set back to original
                    For Each Order In mOrders
                        ' After the dialog closes, each order gets back its saved dates and fee,
                        ' and its invoice number, KID, currency, invoiced customer and factoring
                        ' are cleared.
                        Order.SetInvoiceNo(0)
                        Order.SetInvoicedCustomer(Nothing)
                        Order.InvoiceDate = OrderInvoiceDate.Item(Order)
                        Order.DueDate = OrderDueDate.Item(Order)
                        Order.InvoiceFeeAmount = Amount.Item(Order)
                        Order.InvoiceFeeVat = Vat.Item(Order)
                        Order.SetKidCode(String.Empty)
                        Order.SetCurrency(Nothing)
                        Order.SetFactoring(False)
                    Next
                Else
                    ' An invoiced group is reloaded as every order matching OrderType 2 and this
                    ' invoice number; otherwise only the selected order is shown. Nothing is
                    ' stamped or restored here, and the Print button stays available.
                    If Orders(Index).GroupInvoice Then
                        mOrders = New List(Of Order)(New PELLANOR.SmartList(Of Order)("OrderType=2 and InvoiceNo=" & CStr(Orders(Index).InvoiceNo)))
                    Else
                        mOrders.Add(Orders(Index))
                    End If

                    InitInvoiceForPrint()

                    If mPrinter Is Nothing Then
                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                            If Not String.IsNullOrEmpty(mSetup.Printer) Then
                                mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                            End If
                        Else
                            If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then
                                mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                            End If
                        End If
                    Else
                        mPrintDocument.PrinterSettings.PrinterName = mPrinter
                    End If
                    If mPrintDocument.PrinterSettings.IsValid = False Then
                        mPrintDocument.PrinterSettings.PrinterName = Nothing
                    End If

                    PreviewDialog.Document = mPrintDocument
                    PreviewDialog.Width = PreviewDialog.PrintPreviewControl.PreferredSize.Width + 60
                    PreviewDialog.ShowDialog()
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Renders an approved invoice into a C1 PDF document; an order with invoice number 0 raises a
    ''' WarningException. It returns Nothing when no pages were produced.
    ''' </summary>
    Public Function CreatePdf(ByVal order As DRANEVEX.Order) As C1.C1Pdf.C1PdfDocument
        mErrors.Clear()
        If order.InvoiceNo = 0 Then Throw New WarningException("Kan ikke sende ikke godkjent faktura på mail")
        If order.GroupInvoice Then
            mOrders = New List(Of Order)(New PELLANOR.SmartList(Of Order)("OrderType=2 and InvoiceNo=" & CStr(order.InvoiceNo)))
        Else
            mOrders.Clear()
            mOrders.Add(order)
        End If

        InitInvoiceForPrint()

        ' The PreviewPrintController keeps each page as an image instead of sending it to a
        ' printer, and the PDF is built from those images.
        Dim PPC As New System.Drawing.Printing.PreviewPrintController
        mPrintDocument.PrintController = PPC
        ' The printer is chosen as in PreviewInvoice, except that an empty mPrinter counts the
        ' same as Nothing.
        If String.IsNullOrEmpty(mPrinter) Then
            If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                If Not String.IsNullOrEmpty(mSetup.Printer) Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                End If
            Else
                If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                End If
            End If
        Else
            mPrintDocument.PrinterSettings.PrinterName = mPrinter
        End If

        ' Print errors are swallowed, so the PDF holds whatever pages were captured, or none.
        Try
            mPrintDocument.Print()
        Catch ex As Exception
            ' Ignorerer feilmeldinger. Dette gjøres så programmet ikke stoppes i dropdown i sends faktura med mail. Slik var det imidlertid allerede.
        End Try
        Dim PageInfo() As PreviewPageInfo = PPC.GetPreviewPageInfo
        If PageInfo.Length > 0 Then
            ' The PDF uses the document's default paper kind and orientation. Each page image is
            ' stretched over a full PDF page, so text becomes image content.
            Dim c1pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            c1pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            c1pdf.DrawImage(PageInfo(0).Image, c1pdf.PageRectangle())

            For I As Integer = 1 To PageInfo.Length - 1
                c1pdf.NewPage()
                c1pdf.DrawImage(PageInfo(I).Image, c1pdf.PageRectangle())
            Next
            Return c1pdf
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one PDF per invoice and then sends one e-mail per customer carrying all of that
    ''' customer's PDFs. Uninvoiced orders are skipped and reported in mErrors.
    ''' </summary>
    Public Sub MailInvoice(ByVal orders As PELLANOR.SmartList(Of Order))
        mErrors.Clear()
        Dim OrderList As New List(Of Order)(orders)
        Dim Index As Integer
        ' The key is the customer ID; the value pairs the orders mailed to that customer with
        ' their attachment files.
        Dim CustomerMails As New Dictionary(Of Integer, KeyValuePair(Of List(Of Order), List(Of PELLANOR.SimpleMapi.FileInfo)))
        Dim StatusWindow As New JSWC.Status("Genererer faktura for sending pr mail")
        ' A While loop is used because group handling removes later entries from OrderList, so
        ' Count changes during the loop.
        While Index < OrderList.Count
            If OrderList(Index).InvoiceNo = 0 Then
                mErrors.Add("Ordre nr " & OrderList(Index).ID & " er ikke fakturert ennå")
                Index += 1
                Continue While
            ElseIf OrderList(Index).GroupInvoice Then
                mOrders = New List(Of Order)(New PELLANOR.SmartList(Of Order)("OrderType=2 and InvoiceNo=" & OrderList(Index).InvoiceNo))

                ' Remove other invoices from the same batch. This means that the user do not need to look at all batches (= one customer).
                For I As Integer = OrderList.Count - 1 To Index + 1 Step -1
                    ' The loop runs backwards and only above Index, so removals do not shift the
                    ' current entry or entries not yet checked. Example: invoice 55 at positions
                    ' 2, 4 and 6 yields one PDF, made at position 2.
                    If OrderList(I).InvoiceNo = OrderList(Index).InvoiceNo Then OrderList.RemoveAt(I)
                Next
            Else
                mOrders.Clear()
                mOrders.Add(OrderList(Index))
            End If

            InitInvoiceForPrint()

            Dim PPC As New System.Drawing.Printing.PreviewPrintController
            mPrintDocument.PrintController = PPC
            If String.IsNullOrEmpty(mPrinter) Then
                If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                    If Not String.IsNullOrEmpty(mSetup.Printer) Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                    End If
                Else
                    If Not String.IsNullOrEmpty(mSetup.InvoicePrinter) Then
                        mPrintDocument.PrinterSettings.PrinterName = mSetup.InvoicePrinter
                    End If
                End If
            Else
                mPrintDocument.PrinterSettings.PrinterName = mPrinter
            End If
            If mPrintDocument.PrinterSettings.IsValid = False Then
                mPrintDocument.PrinterSettings.PrinterName = Nothing
            End If
            ' Unlike CreatePdf, an exception from Print is not caught here and leaves the method.
            mPrintDocument.Print()
            ' GetTempFileName creates an empty file. It is replaced with the PDF only when pages
            ' exist; otherwise the empty file is still attached.
            Dim Path As String = System.IO.Path.GetTempFileName
            Dim PageInfo() As PreviewPageInfo = PPC.GetPreviewPageInfo
            If PageInfo.Length > 0 Then
                Dim c1pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                c1pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                c1pdf.DrawImage(PageInfo(0).Image, c1pdf.PageRectangle())

                For I As Integer = 1 To PageInfo.Length - 1
                    c1pdf.NewPage()
                    c1pdf.DrawImage(PageInfo(I).Image, c1pdf.PageRectangle())
                Next
                c1pdf.Save(Path)
            End If

            Dim Attachment As PELLANOR.SimpleMapi.FileInfo
            ' The attachment is named after the document name and invoice number, for example
            ' "Faktura_1042.pdf" for a document named Faktura.
            Attachment.FileName = mPrintDocument.DocumentName & "_" & OrderList(Index).InvoiceNo & ".pdf"
            Attachment.PathName = Path
            ' Invoices of the same customer are added to one entry, so that customer receives a
            ' single mail.
            If CustomerMails.ContainsKey(OrderList(Index).GetCustomer.ID) Then
                CustomerMails(OrderList(Index).GetCustomer.ID).Value.Add(Attachment)
                CustomerMails(OrderList(Index).GetCustomer.ID).Key.Add(OrderList(Index))
            Else
                CustomerMails.Add(OrderList(Index).GetCustomer.ID, New KeyValuePair(Of List(Of Order), List(Of PELLANOR.SimpleMapi.FileInfo))(New List(Of Order)(New Order() {OrderList(Index)}), New List(Of PELLANOR.SimpleMapi.FileInfo)(New PELLANOR.SimpleMapi.FileInfo() {Attachment})))
            End If

            Index += 1
        End While
        StatusWindow.Unload()

        For Each CustomerMail As KeyValuePair(Of Integer, KeyValuePair(Of List(Of Order), List(Of PELLANOR.SimpleMapi.FileInfo))) In CustomerMails
            Dim MailCustomer As New Customer(CustomerMail.Key)
            Dim Email As String = String.Empty
            ' Address priority: InvoiceEmail, then Email, then Email2, which may itself be empty.
            If MailCustomer.InvoiceEmail <> String.Empty Then
                Email = MailCustomer.InvoiceEmail
            ElseIf MailCustomer.Email <> String.Empty Then
                Email = MailCustomer.Email
            Else
                Email = MailCustomer.Email2
            End If
            ' The subject and body are built from the list of orders mailed to this customer and
            ' the document name.
            PELLANOR.SimpleMapi.SendMail(Email, String.Empty, mSetupPrinting.GetEmailInvoiceSubject(mSetup, CustomerMail.Value.Key, mPrintDocument.DocumentName), mSetupPrinting.GetEmailInvoiceText(mSetup, CustomerMail.Value.Key, mPrintDocument.DocumentName), CustomerMail.Value.Value.ToArray())
            For Each MailFile As PELLANOR.SimpleMapi.FileInfo In CustomerMail.Value.Value
                Try
                    ' Each temporary PDF is deleted after sending; a failed delete is ignored so
                    ' the remaining files and customers are still handled.
                    File.Delete(MailFile.PathName)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Computes a modulus 10 check digit. Counting from the rightmost digit, odd positions are
    ''' doubled and their digit sums added, and even positions are added as they are. Example:
    ''' "1234" reversed is 4,3,2,1, giving 8+3+4+1=16, so the result is "4". Any non-digit character
    ''' makes CDbl throw.
    ''' </summary>
    Public Shared Function CheckDigit10(ByVal KidCode As String) As String
        Dim Result As String
        Dim Sum As Integer
        For I As Integer = 1 To KidCode.Length
            If I Mod 2 = 0 Then
                Sum = CInt(Sum + CDbl(Mid(StrReverse(KidCode), I, 1)))
            Else
                Dim Product As Integer = CInt(CDbl(Mid(StrReverse(KidCode), I, 1)) * 2)
                Sum = CInt(Sum + Int(Product / 10))
                Sum += Product Mod 10
            End If
        Next
        ' A sum ending in 0 yields "0"; otherwise the result is ten minus the sum's last digit.
        If Strings.Right(Sum.ToString, 1) = "0" Then
            Result = CStr(0)
        Else
            Result = CStr(10 - CInt(Strings.Right(Sum.ToString, 1)))
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Computes a modulus 11 check character with weights 2,3,4,5,6,7 repeating from the rightmost
    ''' digit. Example: "1234" gives 4×2+3×3+2×4+1×5=30, and 30 Mod 11 = 8, so the result is "3".
    ''' </summary>
    Public Shared Function CheckDigit11(ByVal KidCode As String) As String
        Dim Result As String
        Dim Sum As Integer
        Dim Weights() As Integer = {7, 2, 3, 4, 5, 6}
        Dim Remainder As Integer
        For I As Integer = 1 To KidCode.Length
            ' I Mod 6 picks the weight: positions 1 to 5 use indexes 1 to 5 (weights 2 to 6), and
            ' position 6 uses index 0 (weight 7).
            Sum = CInt(Sum + CDbl(Mid(StrReverse(KidCode), I, 1)) * Weights(I Mod 6))
        Next
        Remainder = Sum Mod 11
        Select Case Remainder
            Case 0
                Result = "0"
            Case 1
                ' A remainder of 1 would need the two-digit value 10, so "-" is returned instead.
                Result = "-"
            Case Else
                Result = CStr(11 - Remainder)
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Returns a clone of a subscription order with index-adjusted prices and expanded placeholders
    ''' in Info; the original order is not modified.
    ''' </summary>
    Private Function MakeSubscriptionOrder(ByVal Original As Order) As Order
        Dim SubscriptionOrder As Order = Original.Clone(True)
        ' Prices are scaled only when both index values are positive and differ. Example:
        ' IndexStart 100, IndexStop 105 and NetPrice 200 give 210.
        If SubscriptionOrder.IndexStart > 0 AndAlso SubscriptionOrder.IndexStop > 0 AndAlso SubscriptionOrder.IndexStart <> SubscriptionOrder.IndexStop Then
            For Each Line As OrderLine In SubscriptionOrder.OrderLines
                Line.NetPrice = Line.NetPrice * SubscriptionOrder.IndexStop / SubscriptionOrder.IndexStart
            Next
        End If
        ' The field is set before the %D replacement, so it holds the original order while
        ' DelDateDelegate runs for each match.
        mSubscriptionOrder = Original
        SubscriptionOrder.Info = System.Text.RegularExpressions.Regex.Replace(SubscriptionOrder.Info, "%D([+-][0-9][0-9]*)?", AddressOf DelDateDelegate)
        SubscriptionOrder.Info = System.Text.RegularExpressions.Regex.Replace(SubscriptionOrder.Info, "%i", SubscriptionOrder.IndexStart.ToString())
        SubscriptionOrder.Info = System.Text.RegularExpressions.Regex.Replace(SubscriptionOrder.Info, "%I", SubscriptionOrder.IndexStop.ToString())
        Return SubscriptionOrder
    End Function
End Class
