' Turns the passed orders into numbered invoices in two passes that share state through the class
' fields mOrders, mErrors and the print document. The first pass checks each uninvoiced order and
' gathers matching orders into one group invoice. It stamps invoice number, dates, KID, fees and
' currency onto them, keeps their old values in dictionaries, and queues an InvoiceToVerity,
' rendering a PDF for every route except paper. The VerifyPrint event then lets a listener accept
' or reject each queued invoice. The second pass saves accepted orders, prints copies, archives,
' sends EHF or email, undoes rejected or failed invoices, and hands unused invoice numbers back to
' Setup.
Imports System.Drawing.Printing
Imports PELLANOR.no.galderel.webservices
Imports System.IO

Partial Public Class PrintInvoice
    ''' <summary>
    ''' Problems are collected in mErrors rather than thrown, so the caller reads mErrors after the
    ''' call; OnlyPrint only switches off the email route, which sends such customers to paper
    ''' instead.
    ''' </summary>
    Public Sub MakeInvoices(ByVal orders As PELLANOR.SmartList(Of Order), ByVal OnlyPrint As Boolean)
        ' A new SetupPrinting is created on each call; EHFInvoicesCount restarts at zero while
        ' EHFInvoicesPath is left as it was.
        mSetupPrinting = New SetupPrinting
        EHFInvoicesCount = 0
        Dim i As Integer
        ' Cleared so that mErrors reports only this run.
        mErrors.Clear()
        ' Works on a copy because grouped orders are removed from it as they are merged, so the
        ' caller's list is not shortened.
        Dim allOrders As New List(Of Order)(orders)
        ' These dictionaries keep each order's values from before invoicing, keyed by the order
        ' object, so a rejected or failed invoice can be restored.
        Dim statusDueDate As New Dictionary(Of Order, Date?) 'Inneholder opprinnelig forfallsdato til orderne
        Dim statusInvoiceDates As New Dictionary(Of Order, Date?) 'Inneholder opprinnelig fakturadato til orderne
        ' The fee dictionaries are filled only when automatic invoice fees are on, which is why
        ' every restore below checks ContainsKey first.
        Dim statusInvoiceFeeAmounts As New Dictionary(Of Order, Decimal)
        Dim statusInvoiceFeeVats As New Dictionary(Of Order, Decimal)
        ' statusOrders maps each generated subscription order to the template order it came from,
        ' so the template's dates and period count can be advanced once the generated order is
        ' saved.
        Dim statusOrders As New Dictionary(Of Order, Order), subscriptionOrder As Order
        ' Holds every built invoice until the listener confirms them all at once after the loop.
        Dim invoices As New List(Of InvoiceToVerity)
        ' A While loop with a manual index is used because allOrders shrinks during the loop;
        ' grouped orders are only removed at indexes above i, so i stays valid.
        While i < allOrders.Count
            RaiseEvent StatusChanged(String.Format("Behandler ordre {0} av {1}", i + 1, allOrders.Count))
            ' Orders that already carry an invoice number are reported and skipped, so they are
            ' not invoiced twice.
            If allOrders(i).InvoiceNo = 0 Then
                Dim passedTest As Boolean = True
                ' The delivery settings come from the invoice customer when one is set (ID > 0),
                ' otherwise from the order's own customer; an order that fails either check is
                ' reported and left out of this run.
                If allOrders(i).Customer.InvoiceCustomer.ID > 0 Then 'Sjekker om det er valgt EHF faktura elle avtalegiro, hvis så sjekker vi at vi har produsentenhetsid for avtalegiro og at vi har riktig oppsett for EHF fakturaer.
                    If allOrders(i).Customer.InvoiceCustomer.EHFInvoice Then
                        If String.IsNullOrWhiteSpace(mSetupPrinting.EHFInvoicePath) Then
                            mErrors.Add("Ordre nr " & allOrders(i).ID & " er markert for sending med EHF, men EHF oppsettet er ugyldig.")
                            passedTest = False
                        End If
                    End If
                    If allOrders(i).Customer.InvoiceCustomer.DirectDebit > 0 Then
                        If mSetupPrinting.DirectDebitCustomerUnitId = 0 Then
                            mErrors.Add("Kunde på ordre nr " & allOrders(i).ID & " ønsker avtalegiro, men kunde enhets id for avtalegiro er ikke lagt inn i oppsett utskriter.")
                            passedTest = False
                        End If
                    End If
                Else
                    If allOrders(i).Customer.EHFInvoice Then
                        If String.IsNullOrWhiteSpace(mSetupPrinting.EHFInvoicePath) Then
                            mErrors.Add("Ordre nr " & allOrders(i).ID & " er markert for sending med EHF, men EHF oppsettet er ugyldig.")
                            passedTest = False
                        End If
                    End If
                    If allOrders(i).Customer.DirectDebit > 0 Then
                        If mSetupPrinting.DirectDebitCustomerUnitId = 0 Then
                            mErrors.Add("Kunde på ordre nr " & allOrders(i).ID & " ønsker avtalegiro, men kunde enhets id for avtalegiro er ikke lagt inn i oppsett utskriter.")
                            passedTest = False
                        End If
                    End If
                End If
                ' mOrders holds the orders of the invoice being built; element 0 is the head order
                ' whose number, KID and dates the other grouped orders copy.
                If passedTest Then
                    mOrders.Clear()
                    ' A non-zero InvoiceFrequency marks a subscription template, so the order from
                    ' MakeSubscriptionOrder is invoiced and saved in its place while the template
                    ' itself stays unnumbered.
                    If allOrders(i).OrderTemplate.InvoiceFrequency <> 0 Then
                        subscriptionOrder = MakeSubscriptionOrder(allOrders(i))
                        mOrders.Add(subscriptionOrder)
                        statusOrders.Add(subscriptionOrder, allOrders(i))
                    Else
                        mOrders.Add(allOrders(i))
                    End If
                    ' Grouping needs the customer to allow group invoices and the head order not
                    ' to opt out. Candidates must share the head's due date, worked out the same
                    ' way: an explicit DueDate wins, else the order's payment term, or the
                    ' customer's when the order term ID is 0, applied to mInvoiceDate.
                    If allOrders(i).Customer.GroupInvoice AndAlso Not mOrders(0).NotGroupInvoice Then
                        Dim dueDate As Date = If(mOrders(0).DueDate IsNot Nothing, mOrders(0).DueDate, If(mOrders(0).PaymentTerm.ID = 0, mOrders(0).Customer.PaymentTerm.GetDueDate(mInvoiceDate), mOrders(0).PaymentTerm.GetDueDate(mInvoiceDate)))
                        ' Scanning from the end down to i + 1 lets RemoveAt drop merged orders
                        ' without shifting the indexes still to be visited, and removal stops them
                        ' from heading an invoice of their own later.
                        For j As Integer = allOrders.Count - 1 To i + 1 Step -1
                            Dim testOrderDueDate As Date = If(allOrders(j).DueDate IsNot Nothing, allOrders(j).DueDate, If(allOrders(j).PaymentTerm.ID = 0, allOrders(j).Customer.PaymentTerm.GetDueDate(mInvoiceDate), allOrders(j).PaymentTerm.GetDueDate(mInvoiceDate)))
                            ' A candidate matches by the same customer number, or, when the head
                            ' has an invoice customer that allows group invoices, by the same
                            ' invoice customer number provided the candidate's own customer also
                            ' allows group invoices.
                            If allOrders(j).InvoiceNo = 0 AndAlso Not allOrders(j).NotGroupInvoice AndAlso (allOrders(i).Customer.CustomerNo = allOrders(j).Customer.CustomerNo OrElse (allOrders(i).Customer.InvoiceCustomer.ID > 0 AndAlso allOrders(i).Customer.InvoiceCustomer.GroupInvoice AndAlso allOrders(i).Customer.InvoiceCustomer.CustomerNo = allOrders(j).Customer.InvoiceCustomer.CustomerNo AndAlso allOrders(j).Customer.GroupInvoice)) AndAlso dueDate = testOrderDueDate Then
                                If allOrders(j).OrderTemplate.InvoiceFrequency <> 0 Then
                                    subscriptionOrder = MakeSubscriptionOrder(allOrders(j))
                                    statusOrders.Add(subscriptionOrder, allOrders(j))
                                Else
                                    subscriptionOrder = allOrders(j)
                                End If
                                mOrders.Add(subscriptionOrder)
                                allOrders.RemoveAt(j)
                            End If
                        Next
                    End If
                    ' Nothing for a Decimal is zero, so the sum starts at 0.
                    Dim totalAmount As Decimal = Nothing
                    ' With automatic fees, any fee already on the orders is kept for undo and then
                    ' cleared, so a merged invoice carries at most the one fee added below.
                    If mSetup.AutomaticInvoiceFee Then
                        For j As Integer = 0 To mOrders.Count - 1
                            statusInvoiceFeeAmounts(mOrders(j)) = mOrders(j).InvoiceFeeAmount
                            statusInvoiceFeeVats(mOrders(j)) = mOrders(j).InvoiceFeeVat
                            mOrders(j).InvoiceFeeAmount = 0
                            mOrders(j).InvoiceFeeVat = 0
                            totalAmount += mOrders(j).NetAmount
                        Next
                        ' The fee applies when the customer takes fees and the absolute total is
                        ' below the threshold, and goes on the last order after sorting with the
                        ' total's sign: threshold 500, fee 35, total -200 gives -35 and a total of
                        ' -235; a total of exactly 0 gives Math.Sign 0 and so no fee.
                        If mOrders(0).Customer.InvoiceFee AndAlso Math.Abs(totalAmount) < mSetup.InvoiceFeeThreshold Then
                            If mOrders.Count > 1 Then mOrders.Sort(AddressOf SortOrders)
                            mOrders(mOrders.Count - 1).InvoiceFeeAmount = mSetup.InvoiceFeeAmount * Math.Sign(totalAmount)
                            ' The fee VAT is stored as the percentage of the configured VAT code,
                            ' not as an amount.
                            mOrders(mOrders.Count - 1).InvoiceFeeVat = New Vat(mSetup.InvoiceFeeVatID).Percentage
                            totalAmount += mOrders(mOrders.Count - 1).InvoiceFeeAmount
                        End If
                    Else
                        For j As Integer = 0 To mOrders.Count - 1
                            totalAmount += mOrders(j).NetAmount
                        Next
                    End If
                    ' A negative mIncludeTreshold invoices every group; otherwise the total, fee
                    ' included, must be strictly greater, so with a threshold of 0 both zero
                    ' totals and credit notes stay uninvoiced in this run.
                    If mIncludeTreshold < 0 OrElse totalAmount > mIncludeTreshold Then
                        ' Each invoice takes the next number from Setup; the prior invoice date is
                        ' kept so an undo can put it back.
                        mOrders(0).SetInvoiceNo(Setup.GetNextInvoiceNo)
                        statusInvoiceDates(mOrders(0)) = mOrders(0).InvoiceDate
                        mOrders(0).InvoiceDate = mInvoiceDate
                        ' The invoiced customer is recorded only when a separate invoice customer
                        ' exists; Nothing clears it.
                        If mOrders(0).Customer.InvoiceCustomer.ID > 0 Then
                            mOrders(0).SetInvoicedCustomer(mOrders(0).Customer.InvoiceCustomer)
                        Else
                            mOrders(0).SetInvoicedCustomer(Nothing)
                        End If

                        ' Factoring needs the customer flag plus a factoring layout above 0 and a
                        ' bank account. The outcome picks the KID layout: the factoring layout is
                        ' passed with False as the last argument, while the normal layout follows
                        ' the OCRMod11 setting.
                        If mOrders(0).Customer.Factoring AndAlso mSetupFactoring.FactoringLayout > 0 AndAlso Not String.IsNullOrWhiteSpace(mSetupFactoring.BankAccount) Then
                            mOrders(0).SetFactoring(True)
                        Else
                            mOrders(0).SetFactoring(False)
                        End If
                        If mOrders(0).Factoring Then
                            mOrders(0).SetKidCode(GenerateKid(mSetupFactoring.KIDLayout, mOrders(0).GetCustomer.CustomerNo, mOrders(0).InvoiceNo, False))
                        Else
                            mOrders(0).SetKidCode(GenerateKid(mSetupPrinting.KidCode, mOrders(0).GetCustomer.CustomerNo, mOrders(0).InvoiceNo, mSetupPrinting.OCRMod11))
                        End If
                        ' The customer's currency is applied only when one is set; otherwise the
                        ' order keeps the currency it has.
                        If mOrders(0).GetCustomer.Currency.ID > 0 Then
                            mOrders(0).SetCurrency(mOrders(0).GetCustomer.Currency)
                        End If
                        ' The original due date is kept for undo before it is changed.
                        statusDueDate(mOrders(0)) = mOrders(0).DueDate
                        ' A credit note (negative total) is due on the invoice date itself; a zero
                        ' or positive total keeps an explicit due date or takes one from the
                        ' payment term, as in the grouping test.
                        If totalAmount < 0 Then
                            mOrders(0).DueDate = mInvoiceDate
                        Else
                            If mOrders(0).DueDate Is Nothing Then
                                If mOrders(0).PaymentTerm.ID = 0 Then
                                    mOrders(0).DueDate = mOrders(0).Customer.PaymentTerm.GetDueDate(mOrders(0).InvoiceDate)
                                Else
                                    mOrders(0).DueDate = mOrders(0).PaymentTerm.GetDueDate(mOrders(0).InvoiceDate)
                                End If
                            End If
                        End If

                        ' Every grouped order, the head included, is flagged with
                        ' SetRefundNote(True) and receives the head's invoice number, due date,
                        ' KID, factoring flag and invoice date, with each order's old dates saved
                        ' first for undo.
                        If mOrders.Count > 1 Then
                            mOrders(0).SetRefundNote(True)
                            For j As Integer = 1 To mOrders.Count - 1
                                mOrders(j).SetRefundNote(True)
                                mOrders(j).SetInvoiceNo(mOrders(0).InvoiceNo)
                                statusDueDate(mOrders(j)) = mOrders(j).DueDate
                                mOrders(j).DueDate = mOrders(0).DueDate
                                mOrders(j).SetKidCode(mOrders(0).KidCode())
                                mOrders(j).SetFactoring(mOrders(0).Factoring)
                                statusInvoiceDates(mOrders(j)) = mOrders(j).InvoiceDate
                                mOrders(j).InvoiceDate = mInvoiceDate
                            Next
                            ' Currency and invoiced customer are copied only when the head
                            ' actually got them, judged by a positive ExchangeRate and a positive
                            ' InvoicedCustomer ID.
                            If mOrders(0).ExchangeRate > 0 Then
                                For j As Integer = 1 To mOrders.Count - 1
                                    mOrders(j).SetCurrency(mOrders(0).GetCustomer.Currency)
                                Next
                            End If
                            If mOrders(0).InvoicedCustomer.ID > 0 Then
                                For j As Integer = 1 To mOrders.Count - 1
                                    mOrders(j).SetInvoicedCustomer(mOrders(0).InvoicedCustomer)
                                Next
                            End If
                        End If
                        ' Called only once mOrders is complete, before any of the rendering below
                        ' uses the print document.
                        InitInvoiceForPrint()
                        ' The delivery route is chosen in this order: all lines hidden, direct
                        ' debit, EHF, email, then paper. Only the all-lines-hidden route passes
                        ' True as the last InvoiceToVerity argument.
                        If mAllLinesHidden Then
                            ' A PreviewPrintController makes the printing produce page images in
                            ' memory instead of sending them to a printer; those images are then
                            ' turned into the PDF.
                            Dim PreviewPrintController As New PreviewPrintController
                            mPrintDocument.PrintController = PreviewPrintController
                            ' An explicit mPrinter wins. Otherwise the normal printer is used when
                            ' InvoiceToNormalPrinter is set and the layout is not WithGiro, and
                            ' the invoice printer in every other case.
                            If String.IsNullOrEmpty(mPrinter) Then
                                PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                            Else
                                PrintCopies(mPrinter, 1)
                            End If
                            Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                            ' The PDF page takes the paper kind and orientation of the print
                            ' document's default page settings, so each captured image fills one
                            ' page.
                            Dim Pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                            ' A new C1PdfDocument already has one page, so the first image is
                            ' drawn on it and NewPage is called only from the second image
                            ' onwards; with no captured pages the PDF stays blank.
                            If printPreviewPages.Length > 0 Then
                                Pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                Pdf.DrawImage(printPreviewPages(0).Image, Pdf.PageRectangle)
                                For j As Integer = 1 To printPreviewPages.Length - 1
                                    Pdf.NewPage()
                                    Pdf.DrawImage(printPreviewPages(j).Image, Pdf.PageRectangle)
                                Next
                            End If
                            invoices.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceMessage, Pdf, True))
                        Else
                            ' Direct debit invoices get a PDF but no email data, and the second
                            ' pass sends nothing further for them.
                            If mOrders(0).GetCustomer.DirectDebit > 0 Then
                                Dim PreviewPrintController As New PreviewPrintController
                                mPrintDocument.PrintController = PreviewPrintController
                                If String.IsNullOrEmpty(mPrinter) Then
                                    PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                Else
                                    PrintCopies(mPrinter, 1)
                                End If
                                Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                                Dim Pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                If printPreviewPages.Length > 0 Then
                                    Pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                    Pdf.DrawImage(printPreviewPages(0).Image, Pdf.PageRectangle)
                                    For j As Integer = 1 To printPreviewPages.Length - 1
                                        Pdf.NewPage()
                                        Pdf.DrawImage(printPreviewPages(j).Image, Pdf.PageRectangle)
                                    Next
                                End If
                                invoices.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceMessage, Pdf, False))
                            Else
                                ' EHF is used only if the customer has a CompanyNo or the head
                                ' order's Amount is positive; an EHF customer with neither falls
                                ' through to email or paper.
                                If mOrders(0).GetCustomer.EHFInvoice AndAlso (Not String.IsNullOrWhiteSpace(mOrders(0).GetCustomer.CompanyNo) OrElse mOrders(0).Amount > 0) Then
                                    Dim PreviewPrintController As New PreviewPrintController
                                    mPrintDocument.PrintController = PreviewPrintController
                                    If String.IsNullOrEmpty(mPrinter) Then
                                        PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                    Else
                                        PrintCopies(mPrinter, 1)
                                    End If
                                    Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                                    Dim Pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                    If printPreviewPages.Length > 0 Then
                                        Pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                        Pdf.DrawImage(printPreviewPages(0).Image, Pdf.PageRectangle)
                                        For j As Integer = 1 To printPreviewPages.Length - 1
                                            Pdf.NewPage()
                                            Pdf.DrawImage(printPreviewPages(j).Image, Pdf.PageRectangle)
                                        Next
                                    End If
                                    invoices.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceMessage, Pdf, False))
                                Else
                                    ' Email needs an InvoiceEmail and OnlyPrint off; subject and
                                    ' body are built here from the orders and the print document's
                                    ' name.
                                    If Not OnlyPrint AndAlso mOrders(0).GetCustomer.InvoiceEmail <> String.Empty Then
                                        Dim PreviewPrintController As New PreviewPrintController
                                        mPrintDocument.PrintController = PreviewPrintController
                                        If String.IsNullOrEmpty(mPrinter) Then
                                            PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                        Else
                                            PrintCopies(mPrinter, 1)
                                        End If
                                        Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                                        Dim Pdf As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                        If printPreviewPages.Length > 0 Then
                                            Pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                            Pdf.DrawImage(printPreviewPages(0).Image, Pdf.PageRectangle)
                                            For j As Integer = 1 To printPreviewPages.Length - 1
                                                Pdf.NewPage()
                                                Pdf.DrawImage(printPreviewPages(j).Image, Pdf.PageRectangle)
                                            Next
                                        End If
                                        ' A pending customer InvoiceMessage is appended to the
                                        ' email body under a heading instead of being printed as a
                                        ' separate note.
                                        If mOrders(0).GetCustomer.InvoiceMessage <> String.Empty Then
                                            invoices.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceEmail, mSetupPrinting.GetEmailInvoiceSubject(mSetup, mOrders, mPrintDocument.DocumentName), mSetupPrinting.GetEmailFirstTimeInvoiceText(mSetup, mOrders, mPrintDocument.DocumentName) & vbNewLine & vbNewLine & "Melding fra systemet:" & vbNewLine & mOrders(0).GetCustomer.InvoiceMessage, Pdf))
                                        Else
                                            invoices.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceEmail, mSetupPrinting.GetEmailInvoiceSubject(mSetup, mOrders, mPrintDocument.DocumentName), mSetupPrinting.GetEmailFirstTimeInvoiceText(mSetup, mOrders, mPrintDocument.DocumentName), Pdf))
                                        End If
                                    Else
                                        ' Paper invoices are queued without a PDF and printed at
                                        ' once; print errors are swallowed here, so the invoice is
                                        ' still offered for confirmation even if printing failed.
                                        invoices.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceMessage))
                                        If String.IsNullOrEmpty(mPrinter) Then
                                            Try
                                                PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                            Catch ex As Exception
                                                'Nothing
                                            End Try
                                        Else
                                            Try
                                                PrintCopies(mPrinter, 1)
                                            Catch ex As Exception
                                                'Nothing
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                mErrors.Add("Ordre nr " & allOrders(i).ID & " er allerede fakturert")
            End If
            ' i only advances here; merged orders were already removed, so they are not visited
            ' again.
            i += 1
        End While
        ' Nothing is confirmed, printed or sent when no invoice was queued, for example when every
        ' order failed a check or fell under the include threshold.
        If invoices.Count > 0 Then
            ' Collects invoice numbers that were handed out but end up unused, each number once.
            Dim releaseInvoiceNoLog As New List(Of Integer)
            Dim e As New InvoiceToVerifyEventArgs(invoices, mSetupPrinting.InvoiceCopies)
            ' The listener marks each invoice Accepted; the copy count is read back from e further
            ' down.
            RaiseEvent VerifyPrint(Me, e)
            For Each invoice In invoices
                ' Notes are printed only for accepted invoices without email, since an emailed
                ' message already went into the body; mOrders, mMessage and mAmount are set first
                ' as the shared state for this note.
                If invoice.Accepted AndAlso invoice.Email Is Nothing AndAlso invoice.Message <> String.Empty Then 'Send melding til produksjon
                    RaiseEvent StatusChanged(String.Format("Skriver ut beskjed til faktura {0}", invoice.InvoiceNo))
                    mOrders = invoice.Orders
                    mMessage = invoice.Message
                    mAmount = Nothing
                    For Each orderItem In mOrders
                        mAmount += orderItem.NetAmount
                    Next
                    Dim aPrintDocument As New Printing.PrintDocument
                    ' Margins of 40 are hundredths of an inch in System.Drawing.Printing, and
                    ' OriginAtMargins makes drawing start inside them.
                    aPrintDocument.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
                    aPrintDocument.OriginAtMargins = True
                    ' The note title names a credit note when the summed net amount is negative.
                    If mAmount < 0 Then
                        aPrintDocument.DocumentName = "Beskjed til kreditnota " & invoice.InvoiceNo
                    Else
                        aPrintDocument.DocumentName = "Beskjed til faktura " & invoice.InvoiceNo
                    End If
                    ' An explicit mPrinter wins; otherwise the setup printer, and if that is empty
                    ' the PrintDocument keeps the system default printer.
                    If String.IsNullOrEmpty(mPrinter) Then
                        If Not String.IsNullOrEmpty(mSetup.Printer) Then aPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                    Else
                        aPrintDocument.PrinterSettings.PrinterName = mPrinter
                    End If
                    AddHandler aPrintDocument.PrintPage, AddressOf mPrintDocument_PrintMessage
                    ' A failed note print does not stop the run; the user is told to write the
                    ' note by hand.
                    Try
                        aPrintDocument.Print()
                    Catch ex As Exception
                        mErrors.Add("Kunne ikke skrive ut beskjeden fra kunde nr. " & invoice.Orders(0).GetCustomer.CustomerNo & ". Skriv notatet manuelt")
                    End Try
                End If
            Next
            ' Accepted invoices are saved order by order; the first failed Save undoes the whole
            ' invoice.
            For Each invoice In invoices
                If invoice.Accepted Then
                    RaiseEvent StatusChanged(String.Format("Godkjenner faktura {0}", invoice.InvoiceNo))
                    ' Reuses i, which is free now that the order loop has ended.
                    For i = 0 To invoice.Orders.Count - 1
                        Try
                            invoice.Orders(i).Save()
                            ' For a generated subscription order the template's invoice date moves
                            ' on one period (from its own date, or from mInvoiceDate when it had
                            ' none), the delivery date moves if set, and a positive remaining
                            ' period count drops by one. A failure here leaves the invoice valid
                            ' and only asks for a manual correction.
                            If statusOrders.ContainsKey(invoice.Orders(i)) Then 'dette er en abonnementsfaktura
                                Try
                                    With statusOrders(invoice.Orders(i))
                                        If .InvoiceDate IsNot Nothing Then
                                            .InvoiceDate = AddInvoiceFrequency(.OrderTemplate.InvoiceFrequencyType, .OrderTemplate.InvoiceFrequency, .InvoiceDate)
                                        Else
                                            .InvoiceDate = AddInvoiceFrequency(.OrderTemplate.InvoiceFrequencyType, .OrderTemplate.InvoiceFrequency, mInvoiceDate)
                                        End If
                                        If .DeliveryDate IsNot Nothing Then
                                            .DeliveryDate = AddInvoiceFrequency(.OrderTemplate.InvoiceFrequencyType, .OrderTemplate.InvoiceFrequency, .DeliveryDate)
                                        End If
                                        If .NoOfInvoices > 0 Then .NoOfInvoices -= 1
                                        .Save()
                                    End With
                                Catch ex As Exception
                                    mErrors.Add("Noe gikk feil ved lagring av abonnementsordre " & statusOrders(invoice.Orders(i)).ID & ". Juster fakturadato, leveringsdato og antall perioder manuelt." & vbNewLine)
                                End Try
                            End If

                        Catch ex As Exception
                            ' The message asks for the paper copy to be destroyed when the invoice
                            ' went out on paper, since that copy names an invoice that was not
                            ' saved.
                            If invoice.SendByPaper Then
                                mErrors.Add("Kunne ikke lagre ordrenr. " & invoice.Orders(i).ID & ". Makuler derfor utskriften av faktura " & invoice.Orders(i).InvoiceNo & vbNewLine)
                            Else
                                mErrors.Add("Kunne ikke lagre ordrenr. " & invoice.Orders(i).ID & ". Faktura " & invoice.Orders(i).InvoiceNo & " er ikke godkjent eller sendt pr " & invoice.SendBy & vbNewLine)
                            End If
                            ' The number is logged once so it can be released at the end.
                            If Not releaseInvoiceNoLog.Contains(invoice.Orders(i).InvoiceNo) Then releaseInvoiceNoLog.Add(invoice.Orders(i).InvoiceNo)
                            ' The failed order is restored in memory from the values kept before
                            ' invoicing; its Save failed, so it is not saved again.
                            invoice.Orders(i).SetInvoiceNo(0)
                            invoice.Orders(i).InvoiceDate = statusInvoiceDates(invoice.Orders(i))
                            invoice.Orders(i).SetInvoicedCustomer(Nothing)
                            invoice.Orders(i).SetFactoring(False)
                            invoice.Orders(i).SetRefundNote(False)
                            invoice.Orders(i).DueDate = statusDueDate(invoice.Orders(i))
                            invoice.Orders(i).SetKidCode(String.Empty)
                            invoice.Orders(i).SetCurrency(Nothing)
                            If statusInvoiceFeeAmounts.ContainsKey(invoice.Orders(i)) Then invoice.Orders(i).InvoiceFeeAmount = statusInvoiceFeeAmounts(invoice.Orders(i))
                            If statusInvoiceFeeVats.ContainsKey(invoice.Orders(i)) Then invoice.Orders(i).InvoiceFeeVat = statusInvoiceFeeVats(invoice.Orders(i))
                            ' Orders 0 to i - 1 were already saved with the invoice data, so after
                            ' restoring they are saved again; a failure there is reported for
                            ' manual follow-up.
                            For j As Integer = 0 To i - 1
                                invoice.Orders(j).SetInvoiceNo(0)
                                invoice.Orders(j).InvoiceDate = statusInvoiceDates(invoice.Orders(j))
                                invoice.Orders(j).SetInvoicedCustomer(Nothing)
                                invoice.Orders(j).SetFactoring(False)
                                invoice.Orders(j).SetRefundNote(False)
                                invoice.Orders(j).DueDate = statusDueDate(invoice.Orders(j))
                                invoice.Orders(j).SetKidCode(String.Empty)
                                invoice.Orders(j).SetCurrency(Nothing)
                                If statusInvoiceFeeAmounts.ContainsKey(invoice.Orders(j)) Then invoice.Orders(j).InvoiceFeeAmount = statusInvoiceFeeAmounts(invoice.Orders(j))
                                If statusInvoiceFeeVats.ContainsKey(invoice.Orders(j)) Then invoice.Orders(j).InvoiceFeeVat = statusInvoiceFeeVats(invoice.Orders(j))
                                Try
                                    invoice.Orders(j).Save()
                                Catch exs As Exception
                                    mErrors.Add("Klarte ikke å oppheve samlefakturering for ordrenr " & invoice.Orders(j).ID & ". Noter ordrenummer og ta kontakt med forhandler før du prøver å fakturere mer!" & vbNewLine)
                                End Try
                            Next
                            ' Clearing Accepted skips copies, archiving and delivery below, and
                            ' Exit For stops saving the remaining orders of this invoice.
                            invoice.Accepted = False
                            Exit For
                        End Try
                    Next
                    If invoice.Accepted Then
                        ' mOrders and the print document are rebuilt for this invoice, since they
                        ' still hold the last invoice built in the first pass.
                        mOrders = invoice.Orders
                        InitInvoiceForPrint()
                        Try
                            If String.IsNullOrEmpty(mPrinter) Then
                                ' Copies go to the setup's normal printer (or mPrinter) with the
                                ' count from the event args, not to the invoice printer.
                                PrintCopies(mSetup.Printer, e.Copies)
                            Else
                                PrintCopies(mPrinter, e.Copies)
                            End If
                        Catch ex As Exception
                            mErrors.Add("Klarte ikke å skrive ut kopi av faktura nr " & invoice.InvoiceNo & vbNewLine)
                        End Try

                        'Putter faktura inn i fakturaarkivet
                        If mSetupPrinting.InvoiceArchivePath <> String.Empty Then
                            ' Archiving runs only when a path is set; any failure, including the
                            ' two WarningExceptions below, is reported with its message and leaves
                            ' the accepted invoice as it is.
                            Try
                                Dim InvoiceArchiveUri As Uri
                                Try
                                    InvoiceArchiveUri = New Uri(mSetupPrinting.InvoiceArchivePath)
                                Catch ex As Exception
                                    Throw New System.ComponentModel.WarningException("Kjenner ikke igjen formatet på fakturaakriv stien. bruk enten en filsti eller prefix med ftp:// eller sftp://")
                                End Try
                                If Not Setup.SharedProVersion And InvoiceArchiveUri.Scheme.ToLower <> "file" Then
                                    Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å bruke ftp eller sftp på fakturaarkivet")
                                End If
                                ' Paper invoices reach this point without a PDF, so one is
                                ' rendered now in the same way as in the first pass.
                                If invoice.PDF Is Nothing Then
                                    Dim PreviewPrintController As New PreviewPrintController
                                    mPrintDocument.PrintController = PreviewPrintController
                                    If String.IsNullOrEmpty(mPrinter) Then
                                        PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                    Else
                                        PrintCopies(mPrinter, 1)
                                    End If
                                    Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                                    invoice.PDF = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                    If printPreviewPages.Length > 0 Then
                                        invoice.PDF.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                        invoice.PDF.DrawImage(printPreviewPages(0).Image, invoice.PDF.PageRectangle)
                                        For j = 1 To printPreviewPages.Length - 1
                                            invoice.PDF.NewPage()
                                            invoice.PDF.DrawImage(printPreviewPages(j).Image, invoice.PDF.PageRectangle)
                                        Next
                                    End If
                                End If
                                ' The PDF is stored as the invoice number plus .pdf, using the
                                ' archive user and password from setup.
                                Using MStr As New MemoryStream
                                    invoice.PDF.Save(MStr)
                                    PELLANOR.StoreFile.StoreFile(InvoiceArchiveUri, invoice.InvoiceNo & ".pdf", mSetupPrinting.InvoiceArchiveUser, mSetupPrinting.InvoiceArchivePsw, MStr)
                                End Using
                            Catch ex As Exception
                                mErrors.Add(String.Format("Kunne ikke lagre faktura nr. {0} til fakturaarkivet. ({1})", invoice.InvoiceNo, ex.Message))
                            End Try
                        End If

                        ' The customer's one-off invoice message is cleared after delivery so it
                        ' does not repeat on the next invoice.
                        If invoice.Orders(0).GetCustomer.InvoiceMessage <> String.Empty Then
                            invoice.Orders(0).GetCustomer.InvoiceMessage = String.Empty
                            Try
                                invoice.Orders(0).GetCustomer.Save()
                            Catch ex As Exception
                                mErrors.Add("Kunne ikke fjerne faktura beskjed fra kunde nr. " & invoice.Orders(0).GetCustomer.CustomerNo & ". Gå inn manuelt og sjekk")
                            End Try
                        End If
                        ' All-lines-hidden and direct debit invoices need no further sending here.
                        If mAllLinesHidden Then
                            'Do nothing
                        Else
                            If invoice.Orders(0).GetCustomer.DirectDebit > 0 Then
                                ' Nothing to do for direct debit
                            ElseIf invoice.Orders(0).GetCustomer.EHFInvoice AndAlso (Not String.IsNullOrWhiteSpace(mOrders(0).GetCustomer.CompanyNo) OrElse mOrders(0).Amount > 0) Then
                                Try
                                    If invoice.PDF Is Nothing Then
                                        Dim PreviewPrintController As New PreviewPrintController
                                        mPrintDocument.PrintController = PreviewPrintController
                                        If mPrinter Is Nothing Then
                                            PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                        Else
                                            PrintCopies(mPrinter, 1)
                                        End If
                                        Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                                        invoice.PDF = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                        If printPreviewPages.Length > 0 Then
                                            invoice.PDF.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                            invoice.PDF.DrawImage(printPreviewPages(0).Image, invoice.PDF.PageRectangle)
                                            For j = 1 To printPreviewPages.Length - 1
                                                invoice.PDF.NewPage()
                                                invoice.PDF.DrawImage(printPreviewPages(j).Image, invoice.PDF.PageRectangle)
                                            Next
                                        End If
                                    End If
                                    ' WriteEhf returns an empty string on success and an error
                                    ' text otherwise; successes are counted, and EHFInvoicesPath
                                    ' is set only while it is still empty.
                                    Dim Message = UBL.WriteEhf(invoice.Orders(0), mSetup, mSetupPrinting, invoice.PDF)
                                    If Message <> String.Empty Then
                                        mErrors.Add("Kunne ikke lage e-faktura for fakturanr " & invoice.InvoiceNo & " (" & Message & ")")
                                    Else
                                        EHFInvoicesCount += 1
                                        If String.IsNullOrEmpty(EHFInvoicesPath) Then EHFInvoicesPath = mSetupPrinting.EHFInvoicePath
                                    End If
                                Catch ex As Exception
                                    mErrors.Add("Kunne ikke lage e-faktura for fakturanr " & invoice.InvoiceNo & " (" & ex.Message & ")")
                                End Try
                            ElseIf invoice.Email IsNot Nothing Then
                                Try

                                    ' Subject and body built in the first pass are kept; only
                                    ' missing ones are filled, using "Faktura" as the document
                                    ' name.
                                    If String.IsNullOrEmpty(invoice.Subject) Then invoice.Subject = mSetupPrinting.GetEmailInvoiceSubject(mSetup, invoice.Orders, "Faktura")
                                    If String.IsNullOrEmpty(invoice.Message) Then invoice.Message = mSetupPrinting.GetEmailFirstTimeInvoiceText(mSetup, invoice.Orders, "Faktura")

                                    If invoice.PDF Is Nothing Then
                                        Dim PreviewPrintController As New PreviewPrintController
                                        mPrintDocument.PrintController = PreviewPrintController
                                        If mPrinter Is Nothing Then
                                            PrintCopies(If(mSetupPrinting.InvoiceToNormalPrinter AndAlso Not mOrders(0).GetCustomer.InvoiceLayout = InvoiceLayout.WithGiro, mSetup.Printer, mSetup.InvoicePrinter), 1)
                                        Else
                                            PrintCopies(mPrinter, 1)
                                        End If
                                        Dim printPreviewPages = PreviewPrintController.GetPreviewPageInfo()
                                        invoice.PDF = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                        If printPreviewPages.Length > 0 Then
                                            invoice.PDF.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                                            invoice.PDF.DrawImage(printPreviewPages(0).Image, invoice.PDF.PageRectangle)
                                            For j = 1 To printPreviewPages.Length - 1
                                                invoice.PDF.NewPage()
                                                invoice.PDF.DrawImage(printPreviewPages(j).Image, invoice.PDF.PageRectangle)
                                            Next
                                        End If
                                    End If

                                    ' The PDF is attached as the invoice number plus .pdf, typed
                                    ' as an invoice attachment.
                                    Dim pdfStream As New MemoryStream
                                    invoice.PDF.Save(pdfStream)
                                    Dim attachments As New List(Of EmailAttachment)
                                    attachments.Add(PELLANOR.Email.MakeAttachment(pdfStream.ToArray, invoice.InvoiceNo & ".pdf", PELLANOR.no.galderel.webservices.AttachmentTypeEnum.Faktura, invoice.InvoiceNo))

                                    Dim sendEmailResult As String
                                    ' Only the tracking flag differs between the two calls; a
                                    ' non-blank result from SendEmail means failure and is
                                    ' reported like an exception.
                                    If invoice.Orders(0).GetCustomer.EmailTracking Then
                                        sendEmailResult = PELLANOR.Email.SendEmail(True, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, invoice.Email, String.Empty, String.Empty, invoice.Subject, invoice.Message, attachments.ToArray)
                                    Else
                                        sendEmailResult = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, invoice.Email, String.Empty, String.Empty, invoice.Subject, invoice.Message, attachments.ToArray)
                                    End If
                                    If Not String.IsNullOrWhiteSpace(sendEmailResult) Then mErrors.Add("Kunne ikke sende fakturanr " & invoice.InvoiceNo & " på e-post til " & invoice.Email & " (" & sendEmailResult & ")")
                                Catch ex As Exception
                                    mErrors.Add("Kunne ikke sende fakturanr " & invoice.InvoiceNo & " på e-post til " & invoice.Email & " (" & ex.Message & ")")
                                End Try
                            End If
                        End If
                    End If
                Else
                    ' A rejected invoice was never saved, so its orders are only restored in
                    ' memory and its number is logged for release.
                    RaiseEvent StatusChanged(String.Format("Annulerer faktura {0}", invoice.InvoiceNo))
                    For Each orderItem In invoice.Orders
                        If Not releaseInvoiceNoLog.Contains(orderItem.InvoiceNo) Then releaseInvoiceNoLog.Add(orderItem.InvoiceNo)
                        orderItem.SetInvoiceNo(0)
                        orderItem.InvoiceDate = statusInvoiceDates(orderItem)
                        orderItem.SetRefundNote(False)
                        orderItem.SetInvoicedCustomer(Nothing)
                        orderItem.SetFactoring(False)
                        orderItem.DueDate = statusDueDate(orderItem)
                        orderItem.SetKidCode(String.Empty)
                        orderItem.SetCurrency(Nothing)
                        If statusInvoiceFeeAmounts.ContainsKey(orderItem) Then orderItem.InvoiceFeeAmount = statusInvoiceFeeAmounts(orderItem)
                        If statusInvoiceFeeVats.ContainsKey(orderItem) Then orderItem.InvoiceFeeVat = statusInvoiceFeeVats(orderItem)
                    Next
                End If
            Next
            ' Numbers are released highest first: a log of 1043, 1041 and 1042 is sorted and
            ' released as 1043, 1042, 1041.
            If releaseInvoiceNoLog.Count > 0 Then
                RaiseEvent StatusChanged("Resetter brukte fakturanummer i oppsett")
                releaseInvoiceNoLog.Sort()
                For i = releaseInvoiceNoLog.Count - 1 To 0 Step -1
                    Setup.ReleaseInvoiceNo(releaseInvoiceNoLog(i))
                Next
            End If
        End If
    End Sub

End Class
