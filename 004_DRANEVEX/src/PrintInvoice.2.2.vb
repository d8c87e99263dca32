' Turns a batch of orders into invoices in two passes. The first pass walks a copy of the input:
' it expands subscription orders into concrete orders and merges group-invoiced orders into one
' invoice held in mOrders. It then assigns the invoice number, KID, currency, due date and invoice
' fee, and queues each invoice for EHF, e-mail or paper; paper invoices go to the printer at once.
' The VerifyPrint event then lets a subscriber accept or reject each queued invoice and choose the
' number of copies. The second pass saves accepted orders, advances subscription templates,
' archives, and sends by EHF or e-mail; rejected or failed invoices are rolled back from
' dictionaries holding each order's earlier values, and their numbers are released. mOrders is
' shared state read by InitInvoiceForPrint, PrintWithPrinter and the message print handler, so it
' must hold the right orders before each print call.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Web.Services
Imports PELLANOR
Imports PELLANOR.no.galderel.ws.reports
Imports PELLANOR.no.galderel.webservices
Imports JSWC
Imports C1.C1Pdf

Partial Public Class PrintInvoice

    ''' <summary>
    ''' orders is only read; its items are copied into a working list. When OnlyPrint is True, the
    ''' e-mail route is skipped and invoices are printed instead. Errors are gathered in mErrors
    ''' instead of being thrown, so a caller reads mErrors afterwards.
    ''' </summary>
    Public Sub MakeInvoices(ByVal orders As SmartList(Of Order), ByVal OnlyPrint As Boolean)
        ' Per-run counters are reset here, but EHFInvoicesPath is only filled when it is empty, so
        ' a value from an earlier run is kept.
        EHFInvoicesCount = 0
        mErrors.Clear()
        ' Working copy, because grouping removes merged orders from it with RemoveAt and the
        ' caller's list must stay intact.
        Dim SourcesList As New List(Of Order)(orders)
        Dim i As Integer
        ' These four dictionaries are keyed by the Order instance and hold the values each order
        ' had before invoicing, so a rejected or unsaved invoice can be put back. The fee
        ' dictionaries are only filled when AutomaticInvoiceFee is on, which is why they are read
        ' with ContainsKey.
        Dim DueDateList As New Dictionary(Of Order, Date?)
        Dim InvoiceDateList As New Dictionary(Of Order, Date?)
        Dim InvoiceFeeAmount As New Dictionary(Of Order, Decimal)
        Dim InvoiceFeeVat As New Dictionary(Of Order, Decimal)
        ' Maps each generated subscription order to its source template order, so the template's
        ' dates and remaining count are only advanced after the generated order has been saved.
        Dim SubscriptionList As New Dictionary(Of Order, Order)
        Dim InvoicesToVerify As New List(Of InvoiceToVerity)
        ' A While loop instead of For, because the list shrinks as merged orders are removed. i is
        ' advanced at the end of each turn or just before Continue While.
        While i < SourcesList.Count
            RaiseEvent StatusChanged(String.Format("Behandler ordre {0} av {1}", i + 1, SourcesList.Count))
            ' Orders that already carry an invoice number are reported as already invoiced, and
            ' are skipped.
            If SourcesList(i).InvoiceNo = 0 Then
                Dim DoThis As Boolean = True
                ' The EHF check uses the separate invoice customer when one is set (ID > 0),
                ' otherwise the order's own customer. An EHF order is skipped with an error when
                ' EHFInvoicePath is blank.
                If SourcesList(i).Customer.InvoiceCustomer.ID > 0 Then
                    If SourcesList(i).Customer.InvoiceCustomer.EHFInvoice AndAlso String.IsNullOrWhiteSpace(mSetupPrinting.EHFInvoicePath) Then
                        mErrors.Add("Ordre nr " & SourcesList(i).ID & " er markert for sending med EHF, men EHF oppsettet er ugyldig.")
                        DoThis = False
                    End If
                Else
                    If SourcesList(i).Customer.EHFInvoice AndAlso String.IsNullOrWhiteSpace(mSetupPrinting.EHFInvoicePath) Then
                        mErrors.Add("Ordre nr " & SourcesList(i).ID & " er markert for sending med EHF, men EHF oppsettet er ugyldig.")
                        DoThis = False
                    End If
                End If
                If DoThis Then
                    ' mOrders is rebuilt for each invoice. Element 0 is the head order whose
                    ' invoice-level values are copied to the rest.
                    mOrders.Clear()
                    ' A non-zero InvoiceFrequency marks a subscription template. The order
                    ' actually invoiced is the one MakeSubscriptionOrder returns, and the template
                    ' stays in SourcesList.
                    If SourcesList(i).OrderTemplate.InvoiceFrequency <> 0 Then
                        Dim o = MakeSubscriptionOrder(SourcesList(i))
                        mOrders.Add(o)
                        SubscriptionList.Add(o, SourcesList(i))
                    Else
                        mOrders.Add(SourcesList(i))
                    End If

                    ' Grouping needs the customer to allow group invoices and the head order not
                    ' to opt out.
                    If SourcesList(i).Customer.GroupInvoice AndAlso Not mOrders(0).NotGroupInvoice Then
                        ' Due date for matching: the order's explicit due date, otherwise its own
                        ' payment term. When the order's term ID is 0, the customer's term is used
                        ' instead. Both terms are applied to mInvoiceDate.
                        Dim DueDate As Date
                        If mOrders(0).DueDate.HasValue Then
                            DueDate = mOrders(0).DueDate
                        Else
                            If mOrders(0).PaymentTerm.ID = 0 Then
                                DueDate = mOrders(0).Customer.PaymentTerm.GetDueDate(mInvoiceDate)
                            Else
                                DueDate = mOrders(0).PaymentTerm.GetDueDate(mInvoiceDate)
                            End If
                        End If
                        ' Runs backwards from the end down to i+1, so RemoveAt(j) only shifts
                        ' indexes already visited. Example: Count 5 and i 1 give j = 4, 3, 2;
                        ' removing index 3 leaves index 2 where it was.
                        For j = SourcesList.Count - 1 To i + 1 Step -1
                            ' Each candidate's due date is worked out by the same rule as the
                            ' head's.
                            Dim DueDateJ As Date
                            If SourcesList(j).DueDate.HasValue Then
                                DueDateJ = SourcesList(j).DueDate
                            Else
                                If SourcesList(j).PaymentTerm.ID = 0 Then
                                    DueDateJ = SourcesList(j).Customer.PaymentTerm.GetDueDate(mInvoiceDate)
                                Else
                                    DueDateJ = SourcesList(j).PaymentTerm.GetDueDate(mInvoiceDate)
                                End If
                            End If
                            ' A candidate must still be uninvoiced and groupable.
                            If SourcesList(j).InvoiceNo = 0 AndAlso Not SourcesList(j).NotGroupInvoice Then
                                ' It must have the same customer number as the head. Otherwise,
                                ' the head's invoice customer must allow group invoices, must
                                ' match the candidate's invoice customer, and the candidate's own
                                ' customer must allow group invoices too.
                                If SourcesList(i).Customer.CustomerNo = SourcesList(j).Customer.CustomerNo OrElse (SourcesList(i).Customer.InvoiceCustomer.ID > 0 AndAlso SourcesList(i).Customer.InvoiceCustomer.GroupInvoice AndAlso SourcesList(i).Customer.InvoiceCustomer.CustomerNo = SourcesList(j).Customer.InvoiceCustomer.CustomerNo AndAlso SourcesList(j).Customer.GroupInvoice) Then
                                    ' Only equal due dates merge. A candidate with another due
                                    ' date stays in SourcesList and is invoiced on its own turn
                                    ' later.
                                    If DueDate = DueDateJ Then
                                        Dim o As Order
                                        If SourcesList(j).OrderTemplate.InvoiceFrequency <> 0 Then
                                            o = MakeSubscriptionOrder(SourcesList(j))
                                            SubscriptionList.Add(o, SourcesList(j))
                                        Else
                                            o = SourcesList(j)
                                        End If
                                        mOrders.Add(o)
                                        ' Removed so the outer loop does not invoice it a second
                                        ' time.
                                        SourcesList.RemoveAt(j)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' The sum of NetAmount decides the fee threshold, the inclusion threshold and
                    ' whether the due date is set to the invoice date for a negative total.
                    Dim TotalAmount As Decimal = 0
                    ' Each order's existing fee is remembered and zeroed, so the total leaves out
                    ' old fees and the invoice gets at most one new fee.
                    If mSetup.AutomaticInvoiceFee Then
                        For j = 0 To mOrders.Count - 1
                            InvoiceFeeAmount(mOrders(j)) = mOrders(j).InvoiceFeeAmount
                            InvoiceFeeVat(mOrders(j)) = mOrders(j).InvoiceFeeVat
                            mOrders(j).InvoiceFeeAmount = 0
                            mOrders(j).InvoiceFeeVat = 0
                            TotalAmount += mOrders(j).NetAmount
                        Next
                        ' The fee is added only for customers with InvoiceFee and when the
                        ' absolute total is below the threshold. Example: fee 50, total -300,
                        ' threshold 1000 gives Sign -1, a fee of -50 and a total of -350. A total
                        ' of exactly 0 gives a fee of 0.
                        If mOrders(0).Customer.InvoiceFee AndAlso Math.Abs(TotalAmount) < mSetup.InvoiceFeeThreshold Then
                            If mOrders.Count > 1 Then
                                ' SortOrders decides which order ends up last and so carries the
                                ' fee.
                                mOrders.Sort(AddressOf SortOrders)
                            End If
                            mOrders(mOrders.Count - 1).InvoiceFeeAmount = mSetup.InvoiceFeeAmount * Math.Sign(TotalAmount)
                            ' InvoiceFeeVat stores the percentage of the Vat loaded from
                            ' InvoiceFeeVatID.
                            mOrders(mOrders.Count - 1).InvoiceFeeVat = New Vat(mSetup.InvoiceFeeVatID).Percentage
                            TotalAmount += mOrders(mOrders.Count - 1).InvoiceFeeAmount
                        End If
                    Else
                        For j = 0 To mOrders.Count - 1
                            TotalAmount += mOrders(j).NetAmount
                        Next
                    End If
                    ' A negative mIncludeTreshold turns the filter off. Otherwise the total must
                    ' be strictly greater. Orders that fail this get no number and are not queued,
                    ' and no error is added.
                    If mIncludeTreshold < 0 OrElse TotalAmount > mIncludeTreshold Then
                        ' The number comes from Setup and is handed back with ReleaseInvoiceNo if
                        ' the invoice is rejected or fails to save. The old InvoiceDate is saved
                        ' before it is overwritten.
                        mOrders(0).SetInvoiceNo(Setup.GetNextInvoiceNo)
                        InvoiceDateList(mOrders(0)) = mOrders(0).InvoiceDate
                        mOrders(0).InvoiceDate = mInvoiceDate
                        'Sjekk kunde
                        If mOrders(0).Customer.InvoiceCustomer.ID > 0 Then
                            mOrders(0).SetInvoicedCustomer(mOrders(0).Customer.InvoiceCustomer)
                        Else
                            mOrders(0).SetInvoicedCustomer(Nothing)
                        End If

                        'Sejkk faktorering
                        If mOrders(0).Customer.Factoring AndAlso mSetupFactoring.FactoringLayout > 0 AndAlso Not String.IsNullOrWhiteSpace(mSetupFactoring.BankAccount) Then
                            mOrders(0).SetFactoring(True)
                        Else
                            mOrders(0).SetFactoring(False)
                        End If
                        'Sett KID-en
                        If mOrders(0).Factoring Then
                            mOrders(0).SetKidCode(GenerateKid(mSetupFactoring.KIDLayout, mOrders(0).GetCustomer.CustomerNo, mOrders(0).InvoiceNo, False))
                        Else
                            mOrders(0).SetKidCode(GenerateKid(mSetupPrinting.KidCode, mOrders(0).GetCustomer.CustomerNo, mOrders(0).InvoiceNo, mSetupPrinting.OCRMod11))
                        End If
                        ' The currency is only set when the customer has one. Otherwise the order
                        ' keeps what it has.
                        If mOrders(0).GetCustomer.Currency.ID > 0 Then
                            mOrders(0).SetCurrency(mOrders(0).GetCustomer.Currency)
                        End If
                        ' The old due date is saved first. A negative total is due on the invoice
                        ' date; otherwise a missing due date is worked out from the new invoice
                        ' date with the same term rule as above.
                        DueDateList(mOrders(0)) = mOrders(0).DueDate
                        If TotalAmount < 0 Then
                            mOrders(0).DueDate = mInvoiceDate
                        ElseIf Not mOrders(0).DueDate.HasValue Then
                            If mOrders(0).PaymentTerm.ID = 0 Then
                                mOrders(0).DueDate = mOrders(0).Customer.PaymentTerm.GetDueDate(mOrders(0).InvoiceDate)
                            Else
                                mOrders(0).DueDate = mOrders(0).PaymentTerm.GetDueDate(mOrders(0).InvoiceDate)
                            End If
                        End If
                        ' For merged invoices, every order gets the head's invoice number, due
                        ' date, KID, factoring flag and invoice date, after each order's own due
                        ' date and invoice date are saved for rollback.
                        If mOrders.Count > 1 Then
                            mOrders(0).SetRefundNote(True)
                            For j = 1 To mOrders.Count - 1
                                mOrders(j).SetRefundNote(True)
                                mOrders(j).SetInvoiceNo(mOrders(0).InvoiceNo)
                                DueDateList(mOrders(j)) = mOrders(j).DueDate
                                mOrders(j).DueDate = mOrders(0).DueDate
                                mOrders(j).SetKidCode(mOrders(0).KidCode)
                                mOrders(j).SetFactoring(mOrders(0).Factoring)
                                InvoiceDateList(mOrders(j)) = mOrders(j).InvoiceDate
                                mOrders(j).InvoiceDate = mInvoiceDate
                            Next
                            ' The customer's currency is only copied to the other orders when the
                            ' head has a positive exchange rate.
                            If mOrders(0).ExchangeRate > 0 Then
                                For j = 1 To mOrders.Count - 1
                                    mOrders(j).SetCurrency(mOrders(0).GetCustomer.Currency)
                                Next
                            End If
                            If mOrders(0).InvoicedCustomer.ID > 0 Then
                                For j = 1 To mOrders.Count - 1
                                    mOrders(j).SetInvoicedCustomer(mOrders(0).InvoicedCustomer)
                                Next
                            End If
                        End If
                        ' Builds the print state from mOrders, so it has to come after every field
                        ' above is set.
                        InitInvoiceForPrint()
                        ' EHF invoices are queued without printing. Continue While skips the i +=
                        ' 1 at the end of the loop, so i is advanced here.
                        If mOrders(0).GetCustomer.EHFInvoice Then
                            If Not String.IsNullOrWhiteSpace(mOrders(0).GetCustomer.CompanyNo) OrElse mOrders(0).Amount > 0 Then
                                InvoicesToVerify.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceMessage))
                                i += 1
                                Continue While
                            End If
                        End If
                        ' E-mail route: the invoice is rendered once through a
                        ' PreviewPrintController, so the pages are kept as images instead of going
                        ' to paper, and the PDF is built from them.
                        If Not OnlyPrint AndAlso mOrders(0).GetCustomer.InvoiceEmail <> String.Empty Then
                            Dim pc As New System.Drawing.Printing.PreviewPrintController
                            mPrintDocument.PrintController = pc
                            If String.IsNullOrEmpty(mPrinter) Then
                                If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                                    PrintWithPrinter(mSetup.Printer, 1)
                                Else
                                    PrintWithPrinter(mSetup.InvoicePrinter, 1)
                                End If
                            Else
                                PrintWithPrinter(mPrinter, 1)
                            End If
                            ' Each preview page image is drawn over a whole PDF page, with paper
                            ' size and orientation taken from the print document's default page
                            ' settings.
                            Dim info = pc.GetPreviewPageInfo
                            Dim doc As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                            If info.Length > 0 Then
                                doc.FontType = FontTypeEnum.Embedded
                                doc.DrawImage(info(0).Image, doc.PageRectangle)
                                For j = 1 To info.Length - 1
                                    doc.NewPage()
                                    doc.DrawImage(info(j).Image, doc.PageRectangle)
                                Next
                            End If
                            ' A pending customer message is added to the e-mail body under a
                            ' system-message heading.
                            If mOrders(0).GetCustomer.InvoiceMessage <> String.Empty Then
                                InvoicesToVerify.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceEmail, mSetupPrinting.GetEmailInvoiceSubject(mSetup, mOrders, mPrintDocument.DocumentName), mSetupPrinting.GetEmailFirstTimeInvoiceText(mSetup, mOrders, mPrintDocument.DocumentName) & vbCrLf & vbCrLf & "Melding fra systemet:" & vbCrLf & mOrders(0).GetCustomer.InvoiceMessage, doc))
                            Else
                                InvoicesToVerify.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceEmail, mSetupPrinting.GetEmailInvoiceSubject(mSetup, mOrders, mPrintDocument.DocumentName), mSetupPrinting.GetEmailFirstTimeInvoiceText(mSetup, mOrders, mPrintDocument.DocumentName), doc))
                            End If
                        Else
                            ' Paper route: queued with the customer message and printed now. A
                            ' print exception is swallowed here, so the invoice still goes on to
                            ' verification.
                            InvoicesToVerify.Add(New InvoiceToVerity(mOrders, mOrders(0).GetCustomer.InvoiceMessage))
                            If String.IsNullOrEmpty(mPrinter) Then
                                Try
                                    If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                                        PrintWithPrinter(mSetup.Printer, 1)
                                    Else
                                        PrintWithPrinter(mSetup.InvoicePrinter, 1)
                                    End If
                                Catch ex As Exception
                                End Try
                            Else
                                Try
                                    PrintWithPrinter(mPrinter, 1)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                End If
            Else
                mErrors.Add("Ordre nr " & SourcesList(i).ID & " er allerede fakturert")
            End If
            i += 1
        End While

        ' The second pass runs only when at least one invoice was queued.
        If InvoicesToVerify.Count > 0 Then
            Dim InvoicesVerified As New List(Of Integer)
            ' The subscriber sees every queued invoice and can set Accepted on each and change
            ' Copies, which is used for the copy print below.
            Dim VerifyEvent As New InvoiceToVerifyEventArgs(InvoicesToVerify, mSetupPrinting.InvoiceCopies)
            RaiseEvent VerifyPrint(Me, VerifyEvent)
            For Each InvVerify In InvoicesToVerify
                ' For each accepted invoice with no e-mail address and a message, the message is
                ' printed on its own document. mPrintDocument_PrintMessage reads mOrders, mMessage
                ' and mAmount, so all three are set first.
                If InvVerify.Accepted AndAlso InvVerify.Email Is Nothing AndAlso InvVerify.Message <> String.Empty Then
                    RaiseEvent StatusChanged(String.Format("Skriver ut beskjed til faktura {0}", InvVerify.InvoiceNo))
                    mOrders = InvVerify.Orders
                    mMessage = InvVerify.Message
                    mAmount = 0
                    For Each o In mOrders
                        mAmount += o.NetAmount
                    Next
                    Dim pdMessage As New System.Drawing.Printing.PrintDocument
                    ' PrintDocument margins are in hundredths of an inch. OriginAtMargins moves
                    ' the drawing origin to the margin corner.
                    pdMessage.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
                    pdMessage.OriginAtMargins = True
                    ' The sign of the summed net amount chooses the credit-note or the invoice
                    ' document name.
                    If mAmount < 0 Then
                        pdMessage.DocumentName = "Beskjed til kreditnota " & InvVerify.InvoiceNo
                    Else
                        pdMessage.DocumentName = "Beskjed til faktura " & InvVerify.InvoiceNo
                    End If
                    ' An explicit mPrinter wins. Otherwise the setup printer is used when it is
                    ' set, and else the system default printer.
                    If String.IsNullOrEmpty(mPrinter) Then
                        If Not String.IsNullOrEmpty(mSetup.Printer) Then
                            pdMessage.PrinterSettings.PrinterName = mSetup.Printer
                        End If
                    Else
                        pdMessage.PrinterSettings.PrinterName = mPrinter
                    End If
                    AddHandler pdMessage.PrintPage, AddressOf mPrintDocument_PrintMessage
                    Try
                        pdMessage.Print()
                    Catch ex As Exception
                        mErrors.Add("Kunne ikke skrive ut beskjeden fra kunde nr. " & InvVerify.Orders(0).GetCustomer.CustomerNo & ". Skriv notatet manuelt")
                    End Try
                End If
            Next
            ' Commit pass. Each accepted invoice is saved order by order, then printed, archived
            ' and sent.
            For Each InvoiceToVerify In InvoicesToVerify
                If InvoiceToVerify.Accepted Then
                    RaiseEvent StatusChanged(String.Format("Godkjenner faktura {0}", InvoiceToVerify.InvoiceNo))
                    ' The first save failure undoes the failed order and every earlier order of
                    ' the same invoice, marks the invoice not accepted and stops saving it.
                    For j = 0 To InvoiceToVerify.Orders.Count - 1
                        Try
                            InvoiceToVerify.Orders(j).Save()
                            ' Only after the generated subscription order is saved does its
                            ' template move on one period.
                            If SubscriptionList.ContainsKey(InvoiceToVerify.Orders(j)) Then
                                Try
                                    With SubscriptionList(InvoiceToVerify.Orders(j))
                                        ' The template's InvoiceDate moves on by one frequency
                                        ' from its own date, or from mInvoiceDate when it has
                                        ' none. DeliveryDate only moves when set, and a
                                        ' NoOfInvoices of 0 is left at 0.
                                        If .InvoiceDate.HasValue Then
                                            .InvoiceDate = AddInvoiceFrequency(.OrderTemplate.InvoiceFrequencyType, .OrderTemplate.InvoiceFrequency, .InvoiceDate)
                                        Else
                                            .InvoiceDate = AddInvoiceFrequency(.OrderTemplate.InvoiceFrequencyType, .OrderTemplate.InvoiceFrequency, mInvoiceDate)
                                        End If
                                        If .DeliveryDate.HasValue Then
                                            .DeliveryDate = AddInvoiceFrequency(.OrderTemplate.InvoiceFrequencyType, .OrderTemplate.InvoiceFrequency, .DeliveryDate)
                                        End If
                                        If .NoOfInvoices > 0 Then
                                            .NoOfInvoices -= 1
                                        End If
                                        .Save()
                                    End With
                                Catch ex As Exception
                                    mErrors.Add("Noe gikk feil ved lagring av abonnementsordre " & SubscriptionList(InvoiceToVerify.Orders(j)).ID & ". Juster fakturadato, leveringsdato og antall perioder manuelt." & vbNewLine)
                                End Try
                            End If
                        Catch ex As Exception
                            If InvoiceToVerify.SendByPaper Then
                                mErrors.Add("Kunne ikke lagre ordrenr. " & InvoiceToVerify.Orders(j).ID & ". Makuler derfor utskriften av faktura " & InvoiceToVerify.Orders(j).InvoiceNo & vbNewLine)
                            Else
                                mErrors.Add("Kunne ikke lagre ordrenr. " & InvoiceToVerify.Orders(j).ID & ". Faktura " & InvoiceToVerify.Orders(j).InvoiceNo & " er ikke godkjent eller sendt pr " & InvoiceToVerify.SendBy & vbNewLine)
                            End If
                            ' Each invoice number is recorded once, so it is released once at the
                            ' end.
                            If Not InvoicesVerified.Contains(InvoiceToVerify.Orders(j).InvoiceNo) Then
                                InvoicesVerified.Add(InvoiceToVerify.Orders(j).InvoiceNo)
                            End If
                            ' The failed order gets back every value saved before invoicing. Every
                            ' queued order has entries in InvoiceDateList and DueDateList, so
                            ' these lookups always find a key.
                            InvoiceToVerify.Orders(j).SetInvoiceNo(0)
                            InvoiceToVerify.Orders(j).InvoiceDate = InvoiceDateList(InvoiceToVerify.Orders(j))
                            InvoiceToVerify.Orders(j).SetInvoicedCustomer(Nothing)
                            InvoiceToVerify.Orders(j).SetFactoring(False)
                            InvoiceToVerify.Orders(j).SetRefundNote(False)
                            InvoiceToVerify.Orders(j).DueDate = DueDateList(InvoiceToVerify.Orders(j))
                            InvoiceToVerify.Orders(j).SetKidCode(String.Empty)
                            InvoiceToVerify.Orders(j).SetCurrency(Nothing)
                            If InvoiceFeeAmount.ContainsKey(InvoiceToVerify.Orders(j)) Then
                                InvoiceToVerify.Orders(j).InvoiceFeeAmount = InvoiceFeeAmount(InvoiceToVerify.Orders(j))
                            End If
                            If InvoiceFeeVat.ContainsKey(InvoiceToVerify.Orders(j)) Then
                                InvoiceToVerify.Orders(j).InvoiceFeeVat = InvoiceFeeVat(InvoiceToVerify.Orders(j))
                            End If
                            ' Orders 0 to j-1 were already saved as invoiced, so they are restored
                            ' and saved again. A failure here leaves a saved invoiced order and is
                            ' reported for manual follow-up.
                            For i = 0 To j - 1
                                InvoiceToVerify.Orders(i).SetInvoiceNo(0)
                                InvoiceToVerify.Orders(i).InvoiceDate = InvoiceDateList(InvoiceToVerify.Orders(i))
                                InvoiceToVerify.Orders(i).SetInvoicedCustomer(Nothing)
                                InvoiceToVerify.Orders(i).SetFactoring(False)
                                InvoiceToVerify.Orders(i).SetRefundNote(False)
                                InvoiceToVerify.Orders(i).DueDate = DueDateList(InvoiceToVerify.Orders(i))
                                InvoiceToVerify.Orders(i).SetKidCode(String.Empty)
                                InvoiceToVerify.Orders(i).SetCurrency(Nothing)
                                If InvoiceFeeAmount.ContainsKey(InvoiceToVerify.Orders(i)) Then
                                    InvoiceToVerify.Orders(i).InvoiceFeeAmount = InvoiceFeeAmount(InvoiceToVerify.Orders(i))
                                End If
                                If InvoiceFeeVat.ContainsKey(InvoiceToVerify.Orders(i)) Then
                                    InvoiceToVerify.Orders(i).InvoiceFeeVat = InvoiceFeeVat(InvoiceToVerify.Orders(i))
                                End If
                                Try
                                    InvoiceToVerify.Orders(i).Save()
                                Catch ex2 As Exception
                                    mErrors.Add("Klarte ikke å oppheve samlefakturering for ordrenr " & InvoiceToVerify.Orders(i).ID & ". Noter ordrenummer og ta kontakt med forhandler før du prøver å fakturere mer!" & vbNewLine)
                                End Try
                            Next
                            ' Clearing Accepted makes the later steps skip this invoice. Exit For
                            ' stops the remaining orders from being saved.
                            InvoiceToVerify.Accepted = False
                            Exit For
                        End Try
                    Next
                    ' Every order is now saved. mOrders is pointed at this invoice and print state
                    ' is rebuilt before the copies are printed with the subscriber's copy count.
                    If InvoiceToVerify.Accepted Then
                        mOrders = InvoiceToVerify.Orders
                        InitInvoiceForPrint()
                        Try
                            If String.IsNullOrEmpty(mPrinter) Then
                                PrintWithPrinter(mSetup.Printer, VerifyEvent.Copies)
                            Else
                                PrintWithPrinter(mPrinter, VerifyEvent.Copies)
                            End If
                        Catch ex As Exception
                            mErrors.Add("Klarte ikke å skrive ut kopi av faktura nr " & InvoiceToVerify.InvoiceNo & vbNewLine)
                        End Try
                        ' The archive path is parsed as a Uri. A plain file path gives the "file"
                        ' scheme; other schemes are refused unless SharedProVersion is set. Both
                        ' WarningExceptions end in the outer catch as an archive error.
                        If mSetupPrinting.InvoiceArchivePath <> String.Empty Then
                            Try
                                Dim ArchiveUri As Uri
                                Try
                                    ArchiveUri = New Uri(mSetupPrinting.InvoiceArchivePath)
                                Catch ex As Exception
                                    Throw New WarningException("Kjenner ikke igjen formatet på fakturaakriv stien. bruk enten en filsti eller prefix med ftp:// eller sftp://")
                                End Try
                                If Setup.SharedProVersion = False And ArchiveUri.Scheme.ToLower <> "file" Then
                                    Throw New WarningException("Du trenger pro versjon av Galderel for å bruke ftp eller sftp på fakturaarkivet")
                                End If
                                ' The PDF is only rendered when the e-mail phase did not already
                                ' build one, and it is kept on the invoice for EHF and e-mail
                                ' below.
                                If InvoiceToVerify.PDF Is Nothing Then
                                    Dim pc As New System.Drawing.Printing.PreviewPrintController
                                    mPrintDocument.PrintController = pc
                                    If String.IsNullOrEmpty(mPrinter) Then
                                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                                            PrintWithPrinter(mSetup.Printer, 1)
                                        Else
                                            PrintWithPrinter(mSetup.InvoicePrinter, 1)
                                        End If
                                    Else
                                        PrintWithPrinter(mPrinter, 1)
                                    End If
                                    Dim info = pc.GetPreviewPageInfo
                                    InvoiceToVerify.PDF = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                    If info.Length > 0 Then
                                        InvoiceToVerify.PDF.FontType = FontTypeEnum.Embedded
                                        InvoiceToVerify.PDF.DrawImage(info(0).Image, InvoiceToVerify.PDF.PageRectangle)
                                        For j = 1 To info.Length - 1
                                            InvoiceToVerify.PDF.NewPage()
                                            InvoiceToVerify.PDF.DrawImage(info(j).Image, InvoiceToVerify.PDF.PageRectangle)
                                        Next
                                    End If
                                End If
                                ' The PDF is written to memory and stored as "<InvoiceNo>.pdf"
                                ' with the archive user and password.
                                Using s As New MemoryStream
                                    InvoiceToVerify.PDF.Save(s)
                                    StoreFile.StoreFile(ArchiveUri, InvoiceToVerify.InvoiceNo & ".pdf", mSetupPrinting.InvoiceArchiveUser, mSetupPrinting.InvoiceArchivePsw, s)
                                End Using
                            Catch ex As Exception
                                mErrors.Add(String.Format("Kunne ikke lagre faktura nr. {0} til fakturaarkivet. ({1})", InvoiceToVerify.InvoiceNo, ex.Message))
                            End Try
                        End If
                        ' The customer's invoice message is cleared and saved once an invoice is
                        ' accepted, so it does not show up on the next invoice.
                        If InvoiceToVerify.Orders(0).GetCustomer.InvoiceMessage <> String.Empty Then
                            InvoiceToVerify.Orders(0).GetCustomer.InvoiceMessage = String.Empty
                            Try
                                InvoiceToVerify.Orders(0).GetCustomer.Save()
                            Catch ex As Exception
                                mErrors.Add("Kunne ikke fjerne faktura beskjed fra kunde nr. " & InvoiceToVerify.Orders(0).GetCustomer.CustomerNo & ". Gå inn manuelt og sjekk")
                            End Try
                        End If
                        ' UBL.WriteEhf returns an empty string on success and error text
                        ' otherwise. Continue For skips the e-mail step for EHF invoices.
                        If InvoiceToVerify.Orders(0).GetCustomer.EHFInvoice Then
                            If Not String.IsNullOrWhiteSpace(mOrders(0).GetCustomer.CompanyNo) OrElse mOrders(0).Amount > 0 Then
                                Try
                                    If InvoiceToVerify.PDF Is Nothing Then
                                        Dim pc As New System.Drawing.Printing.PreviewPrintController
                                        mPrintDocument.PrintController = pc
                                        If mPrinter Is Nothing Then
                                            If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                                                PrintWithPrinter(mSetup.Printer, 1)
                                            Else
                                                PrintWithPrinter(mSetup.InvoicePrinter, 1)
                                            End If
                                        Else
                                            PrintWithPrinter(mPrinter, 1)
                                        End If
                                        Dim info = pc.GetPreviewPageInfo
                                        InvoiceToVerify.PDF = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                        If info.Length > 0 Then
                                            InvoiceToVerify.PDF.FontType = FontTypeEnum.Embedded
                                            InvoiceToVerify.PDF.DrawImage(info(0).Image, InvoiceToVerify.PDF.PageRectangle)
                                            For j = 1 To info.Length - 1
                                                InvoiceToVerify.PDF.NewPage()
                                                InvoiceToVerify.PDF.DrawImage(info(j).Image, InvoiceToVerify.PDF.PageRectangle)
                                            Next
                                        End If
                                    End If
                                    Dim sError = UBL.WriteEhf(InvoiceToVerify.Orders(0), mSetup, mSetupPrinting, InvoiceToVerify.PDF)
                                    If sError <> String.Empty Then
                                        mErrors.Add("Kunne ikke lage e-faktura for fakturanr " & InvoiceToVerify.InvoiceNo & " (" & sError & ")")
                                    Else
                                        EHFInvoicesCount += 1
                                        If String.IsNullOrEmpty(EHFInvoicesPath) Then
                                            EHFInvoicesPath = mSetupPrinting.EHFInvoicePath
                                        End If
                                    End If
                                Catch ex3 As Exception
                                    mErrors.Add("Kunne ikke lage e-faktura for fakturanr " & InvoiceToVerify.InvoiceNo & " (" & ex3.Message & ")")
                                End Try
                                Continue For
                            End If
                        End If
                        ' Empty subject or body fall back to the setup texts with "Faktura" as the
                        ' document name.
                        If InvoiceToVerify.Email IsNot Nothing Then
                            Try
                                If String.IsNullOrEmpty(InvoiceToVerify.Subject) Then
                                    InvoiceToVerify.Subject = mSetupPrinting.GetEmailInvoiceSubject(mSetup, InvoiceToVerify.Orders, "Faktura")
                                End If
                                If String.IsNullOrEmpty(InvoiceToVerify.Message) Then
                                    InvoiceToVerify.Message = mSetupPrinting.GetEmailFirstTimeInvoiceText(mSetup, InvoiceToVerify.Orders, "Faktura")
                                End If
                                If InvoiceToVerify.PDF Is Nothing Then
                                    Dim pc As New System.Drawing.Printing.PreviewPrintController
                                    mPrintDocument.PrintController = pc
                                    If mPrinter Is Nothing Then
                                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                                            PrintWithPrinter(mSetup.Printer, 1)
                                        Else
                                            PrintWithPrinter(mSetup.InvoicePrinter, 1)
                                        End If
                                    Else
                                        PrintWithPrinter(mPrinter, 1)
                                    End If
                                    Dim info = pc.GetPreviewPageInfo
                                    InvoiceToVerify.PDF = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                                    If info.Length > 0 Then
                                        InvoiceToVerify.PDF.FontType = FontTypeEnum.Embedded
                                        InvoiceToVerify.PDF.DrawImage(info(0).Image, InvoiceToVerify.PDF.PageRectangle)
                                        For j = 1 To info.Length - 1
                                            InvoiceToVerify.PDF.NewPage()
                                            InvoiceToVerify.PDF.DrawImage(info(j).Image, InvoiceToVerify.PDF.PageRectangle)
                                        Next
                                    End If
                                End If
                                ' The PDF bytes are attached as "<InvoiceNo>.pdf".
                                Dim s As New MemoryStream
                                InvoiceToVerify.PDF.Save(s)
                                Dim Attachments As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
                                Attachments.Add(PELLANOR.Email.MakeAttachment(s.ToArray, InvoiceToVerify.InvoiceNo & ".pdf", AttachmentTypeEnum.PDF, InvoiceToVerify.InvoiceNo))
                                Dim EmailMessage As String
                                ' The first argument passes the customer's EmailTracking flag. A
                                ' non-blank return value is treated as a send error.
                                If InvoiceToVerify.Orders(0).GetCustomer.EmailTracking Then
                                    EmailMessage = PELLANOR.Email.SendEmail(True, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, InvoiceToVerify.Email, String.Empty, String.Empty, InvoiceToVerify.Subject, InvoiceToVerify.Message, Attachments.ToArray)
                                Else
                                    EmailMessage = PELLANOR.Email.SendEmail(False, mSetup.LicenceNo, mSetup.DefaultEmail, mSetup.Name, InvoiceToVerify.Email, String.Empty, String.Empty, InvoiceToVerify.Subject, InvoiceToVerify.Message, Attachments.ToArray)
                                End If
                                If Not String.IsNullOrWhiteSpace(EmailMessage) Then
                                    mErrors.Add("Kunne ikke sende fakturanr " & InvoiceToVerify.InvoiceNo & " på e-post til " & InvoiceToVerify.Email & " (" & EmailMessage & ")")
                                End If
                            Catch ex As Exception
                                mErrors.Add("Kunne ikke sende fakturanr " & InvoiceToVerify.InvoiceNo & " på e-post til " & InvoiceToVerify.Email & " (" & ex.Message & ")")
                            End Try
                        End If
                    End If
                Else
                    ' Rejected invoices: every order gets back its values from before invoicing,
                    ' in memory only. No Save is called on this path, and each number is queued
                    ' for release.
                    RaiseEvent StatusChanged(String.Format("Annulerer faktura {0}", InvoiceToVerify.InvoiceNo))
                    For Each o In InvoiceToVerify.Orders
                        If Not InvoicesVerified.Contains(o.InvoiceNo) Then
                            InvoicesVerified.Add(o.InvoiceNo)
                        End If
                        o.SetInvoiceNo(0)
                        o.InvoiceDate = InvoiceDateList(o)
                        o.SetRefundNote(False)
                        o.SetInvoicedCustomer(Nothing)
                        o.SetFactoring(False)
                        o.DueDate = DueDateList(o)
                        o.SetKidCode(String.Empty)
                        o.SetCurrency(Nothing)
                        If InvoiceFeeAmount.ContainsKey(o) Then
                            o.InvoiceFeeAmount = InvoiceFeeAmount(o)
                        End If
                        If InvoiceFeeVat.ContainsKey(o) Then
                            o.InvoiceFeeVat = InvoiceFeeVat(o)
                        End If
                    Next
                End If
            Next
            ' Numbers from rejected or unsaved invoices are sorted and released from highest to
            ' lowest. Example: [12, 10, 11] is released as 12, 11, 10.
            If InvoicesVerified.Count > 0 Then
                RaiseEvent StatusChanged("Resetter brukte fakturanummer i oppsett")
                InvoicesVerified.Sort()
                For i = InvoicesVerified.Count - 1 To 0 Step -1
                    Setup.ReleaseInvoiceNo(InvoicesVerified(i))
                Next
            End If
        End If

    End Sub

End Class
