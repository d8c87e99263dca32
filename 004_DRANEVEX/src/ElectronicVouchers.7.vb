' Uploads sales orders to an online accounting service through the Tripletex client, and returns
' the path of an event log or Nothing. Orders are grouped by invoice number, and each group
' becomes one invoice holding a single order. The header fields come from the group's first order.
' Each sales line becomes one or two product lines, created in the service on demand. Configured
' extra postings for a line are collected into a separate voucher for the invoice. That voucher is
' sent only after the invoice has been posted. A `warnings` list records each successful upload.
' Every failure message repeats that list, and it is written to a text file at the end.
Imports System.ComponentModel
Imports System.IO
Imports PELLANOR

Partial Public Class ElectronicVouchers

#Region "Tripletex"
    ''' <summary>
    ''' Needs a token that lets Connect succeed, and the first order of each invoice group must have
    ''' InvoiceDate and DueDate set, because `.Value` is read from both. Every failure throws
    ''' WarningException, which stops the whole batch. Invoices uploaded before the failure stay in
    ''' the service and are listed in the exception text.
    ''' </summary>
    Private Shared Function PostInvoicesToTripletex(filename As String, orders As SmartList(Of Order), employeeToken As String) As String
        Dim printSetup As New SetupPrinting
        Dim setupGeneral As New Setup
        ' A blank fee name is replaced by a default before any fee product is looked up or
        ' created, because it becomes the product name.
        If String.IsNullOrWhiteSpace(printSetup.InvoiceFeeName) Then printSetup.InvoiceFeeName = "Ekspedisjonsgebyr"

        Dim tripletexApi As New Tripletex()
        ' A failed login skips all work and throws at the end of the method with the client's last
        ' error message.
        If tripletexApi.Connect(employeeToken) Then
            ' Orders that share an InvoiceNo end up in one list, which becomes one invoice. Three
            ' orders carrying invoice numbers 7, 7 and 8 give two entries: 7 with two orders and 8
            ' with one.
            Dim invoices As New Dictionary(Of Integer, List(Of Order))
            For Each currentOrder As Order In orders
                If Not invoices.TryGetValue(currentOrder.InvoiceNo, Nothing) Then
                    invoices.Add(currentOrder.InvoiceNo, New List(Of Order))
                End If
                invoices(currentOrder.InvoiceNo).Add(currentOrder)
            Next

            ' Despite its name, this list only receives success events. It serves as the "events
            ' before the error" text in every exception and as the content of the log file.
            Dim warnings = New List(Of String)
            For Each invoice In invoices
                ' There is one voucher per invoice for extra postings, dated by the first order's
                ' invoice date. It is posted only if at least one posting was added.
                Dim voucher = New Tripletex.Voucher With {
                    .date = invoice.Value(0).InvoiceDate,
                    .year = invoice.Value(0).InvoiceDate?.Year,
                    .description = $"Ekstraføringer til faktura {invoice.Value(0).InvoiceNo}"}
                ' Lookup results are read as negative for an error, 0 for not found, and positive
                ' for an existing id. Not found leads to creating the customer from the first
                ' order.
                Dim customerId As Integer = CInt(tripletexApi.GetCustomerId(invoice.Value(0).GetCustomer().CustomerNo, False))
                If customerId < 0 Then
                    If warnings.Count > 0 Then
                        Throw New WarningException($"Feil ved søk på kunde: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                    Else
                        Throw New WarningException($"Feil ved søk på kunde: {tripletexApi.LastErrorMessage}")
                    End If
                ElseIf customerId = 0 Then
                    customerId = CInt(tripletexApi.PostCustomer(invoice.Value(0).GetCustomer()))
                    If customerId < 0 Then
                        If warnings.Count > 0 Then
                            Throw New WarningException($"Feil ved opprettelse av kunde {invoice.Value(0).GetCustomer().CustomerNo}: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                        Else
                            Throw New WarningException($"Feil ved opprettelse av kunde {invoice.Value(0).GetCustomer().CustomerNo}: {tripletexApi.LastErrorMessage}")
                        End If
                    End If
                End If

                ' The invoice number is the group key, so the numbering from the import is kept.
                ' Dates, KID and customer come from the first order of the group.
                Dim tripletexInvoice = New Tripletex.Invoice With {
                    .invoiceNumber = invoice.Key,
                    .invoiceDate = invoice.Value(0).InvoiceDate.Value,
                    .invoiceDueDate = invoice.Value(0).DueDate.Value,
                    .comment = printSetup.InvoiceText,
                    .customer = New Tripletex.CustomerSupplier With {.id = customerId}
                }
                If Not String.IsNullOrWhiteSpace(invoice.Value(0).KidCode) Then tripletexInvoice.kid = invoice.Value(0).KidCode
                tripletexInvoice.orders = New List(Of Tripletex.Order)
                ' Every order in the group is merged into this single order. Its delivery date
                ' falls back to the order date when DeliveryDate is Nothing.
                Dim tripletexOrder = New Tripletex.Order With {
                    .customer = New Tripletex.CustomerSupplier With {.id = customerId},
                    .deliveryDate = If(invoice.Value(0).DeliveryDate, invoice.Value(0).OrderDate),
                    .orderDate = invoice.Value(0).OrderDate
                }
                tripletexOrder.orderLines = New List(Of Tripletex.OrderLine)
                tripletexInvoice.orders.Add(tripletexOrder)

                ' How an order is presented depends on whether the invoice merges several orders.
                ' Merged orders become descriptive text lines. A single order fills the order's
                ' own comment, reference and contact fields.
                For Each invoiceOrder As Order In invoice.Value
                    Dim tripletexOrderLine = New Tripletex.OrderLine
                    If invoice.Value.Count > 1 Then
                        tripletexOrderLine = New Tripletex.OrderLine
                        ' Texts are localized to the customer's language, including the order date
                        ' in short date format, so a merged invoice reads consistently for the
                        ' recipient.
                        Dim culture = RegionalInfo.GetCultureInfo(invoiceOrder.GetCustomer().Language)
                        tripletexOrderLine.description = "-= Galderel " &
                                                         My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", culture) & " " &
                                                         invoiceOrder.ID & " - " &
                                                         invoiceOrder.OrderDate.ToString("d", culture) & " =-"
                        Dim ordersInfo As New List(Of String)
                        If Not String.IsNullOrWhiteSpace(invoiceOrder.Reference) Then ordersInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", culture) & ": " & invoiceOrder.Reference)
                        If Not String.IsNullOrWhiteSpace(invoiceOrder.YourRef) Then ordersInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", culture) & ": " & invoiceOrder.YourRef)
                        ' Project details are added only when the order has a project and the
                        ' setup does not suppress project info on invoices.
                        If invoiceOrder.Project.ID > 0 AndAlso Not printSetup.NoInvoiceProjectInfo Then ordersInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", culture) & ": " & invoiceOrder.Project.ProjectNo & " " & invoiceOrder.Project.Name & ", " & invoiceOrder.Project.Description)
                        ordersInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", culture) & ": " & invoiceOrder.Employee.Name)
                        tripletexOrderLine.description &= (vbCrLf & String.Join(", ", ordersInfo))
                        ' sortIndex is always the current line count, so lines keep insertion
                        ' order as 0, 1, 2 and so on.
                        tripletexOrderLine.sortIndex = tripletexOrder.orderLines.Count
                        tripletexOrder.orderLines.Add(tripletexOrderLine)
                        ' Free-text info gets a separator line and then one text line per
                        ' non-blank line. The info is split on both CRLF and LF, so either line
                        ' ending works.
                        If Not String.IsNullOrWhiteSpace(invoiceOrder.Info) Then
                            tripletexOrderLine = New Tripletex.OrderLine
                            tripletexOrderLine.description = "---"
                            tripletexOrderLine.sortIndex = tripletexOrder.orderLines.Count
                            tripletexOrder.orderLines.Add(tripletexOrderLine)
                            For Each info In invoiceOrder.Info.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                                If Not String.IsNullOrWhiteSpace(info) Then
                                    tripletexOrderLine = New Tripletex.OrderLine
                                    tripletexOrderLine.description = info
                                    tripletexOrderLine.sortIndex = tripletexOrder.orderLines.Count
                                    tripletexOrder.orderLines.Add(tripletexOrderLine)
                                End If
                            Next
                        End If
                    Else
                        tripletexOrder.invoiceComment = "Galderel ordre nr: " & invoiceOrder.ID & vbCrLf & invoiceOrder.Info
                        If Not String.IsNullOrWhiteSpace(invoiceOrder.Reference) Then tripletexOrder.reference = invoiceOrder.Reference
                        tripletexOrder.ourContact = New Tripletex.Contact()
                        ' The employee name is split at the last space. "A B C" becomes first part
                        ' "A B" and last part "C", while a name without a space goes whole into
                        ' the first argument. Passing 0 as the third argument marks our own
                        ' contact, not tied to a customer.
                        Dim idx As Integer = invoiceOrder.Employee.Name.LastIndexOf(" "c)
                        If idx < 0 Then
                            tripletexOrder.ourContact.id = tripletexApi.EnsureContactId(invoiceOrder.Employee.Name, String.Empty, 0L)
                        Else
                            tripletexOrder.ourContact.id = tripletexApi.EnsureContactId(invoiceOrder.Employee.Name.Substring(0, idx), invoiceOrder.Employee.Name.Substring(idx + 1), 0L)
                        End If
                        ' The customer's reference person is split the same way, but bound to the
                        ' customer id, so the contact is found or created under that customer.
                        If Not String.IsNullOrWhiteSpace(invoiceOrder.YourRef) Then
                            tripletexOrder.contact = New Tripletex.Contact()
                            idx = invoiceOrder.YourRef.LastIndexOf(" "c)
                            If idx < 0 Then
                                tripletexOrder.contact.id = tripletexApi.EnsureContactId(invoiceOrder.YourRef, String.Empty, customerId)
                            Else
                                tripletexOrder.contact.id = tripletexApi.EnsureContactId(invoiceOrder.YourRef.Substring(0, idx), invoiceOrder.YourRef.Substring(idx + 1), customerId)
                            End If
                        End If
                    End If

                    For Each salesLine As OrderLine In invoiceOrder.OrderLines
                        ' When the VAT base differs from the net amount, the line is split into a
                        ' VAT-free part and a taxable part. For example, net 1000, VAT base 200
                        ' and VAT 50 give a free line of 800 and a taxable line of 250.
                        Dim vatBase = PostingGroup.GetVatBase(salesLine.NetAmount, salesLine.Cost, salesLine.VatBase)
                        If vatBase <> salesLine.NetAmount Then
                            Dim postingFreeAccount = salesLine.Article.PostingGroup.FreeAccount
                            ' A customer-level free account, when positive, overrides the posting
                            ' group's free account for the VAT-free part.
                            If invoiceOrder.GetCustomer().PostingFreeAccount > 0 Then postingFreeAccount = invoiceOrder.GetCustomer().PostingFreeAccount
                            Dim externalVatCode = salesLine.Article.PostingGroup.FreeVatCode
                            If String.IsNullOrWhiteSpace(externalVatCode) Then externalVatCode = "5"
                            ' The suffix "-0" gives the VAT-free part its own product, separate
                            ' from the taxable product of the same article, because each product
                            ' carries one account and VAT code.
                            Dim externalArticleNo = $"P{salesLine.ArticleNo}-0"
                            Dim tripletexArticleId As Integer = CInt(tripletexApi.EnsureProductId(externalArticleNo, salesLine.Article.Name, tripletexApi.GetAccountId(postingFreeAccount), externalVatCode))
                            If tripletexArticleId = -1 Then
                                If warnings.Count > 0 Then
                                    Throw New WarningException($"Feil ved søk/opprettelse av vare {externalArticleNo}: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                                Else
                                    Throw New WarningException($"Feil ved søk/opprettelse av vare {externalArticleNo}: {tripletexApi.LastErrorMessage}")
                                End If
                            Else
                                tripletexOrderLine = New Tripletex.OrderLine With {
                                    .count = salesLine.Count,
                                    .product = New Tripletex.Product With {.id = tripletexArticleId}
                                }
                                If Not String.IsNullOrWhiteSpace(salesLine.Info) Then tripletexOrderLine.description = vbCrLf & salesLine.Info
                                tripletexOrderLine.discount = salesLine.Discount
                                tripletexOrderLine.unitPriceIncludingVatCurrency = salesLine.NetAmount - vatBase
                                ' Prices are sent as gross before discount, and the service
                                ' applies the discount back. For net 80 at 20 percent discount and
                                ' count 4: 80 / 0.8 = 100, then 100 / 4 = 25 per unit. A discount
                                ' of 100 skips the division, and so does a count of 0.
                                If tripletexOrderLine.discount <> 100 Then tripletexOrderLine.unitPriceIncludingVatCurrency /= (1 - tripletexOrderLine.discount / 100)
                                If tripletexOrderLine.count <> 0 Then tripletexOrderLine.unitPriceIncludingVatCurrency /= tripletexOrderLine.count
                                tripletexOrderLine.sortIndex = tripletexOrder.orderLines.Count
                                tripletexOrder.orderLines.Add(tripletexOrderLine)
                            End If
                        End If
                        ' Account and VAT id are chosen by the line's VAT percentage from the
                        ' article's posting group. A VAT id of 0 means the line uses the group's
                        ' free VAT code.
                        Dim account = salesLine.Article.PostingGroup.GetAccount(salesLine.VatPercentage)
                        Dim vatID = salesLine.Article.PostingGroup.GetVatID(salesLine.VatPercentage)
                        Dim externalVatNo As String
                        If vatID = 0 Then
                            externalVatNo = salesLine.Article.PostingGroup.FreeVatCode
                            If String.IsNullOrWhiteSpace(externalVatNo) Then externalVatNo = "5"
                        Else
                            externalVatNo = Cache(Of Vat).GetID(vatID).ExternalVatCode
                            If String.IsNullOrWhiteSpace(externalVatNo) Then
                                ' When the VAT record has no external code, one is fetched from
                                ' the service by percentage band. Select Case takes the first
                                ' matching case, so 14 percent falls in the first band, and
                                ' percentages outside 6 to 20 use the last lookup.
                                Select Case Cache(Of Vat).GetID(vatID).Percentage
                                    Case 6 To 14
                                        externalVatNo = CStr(tripletexApi.GetVatId("33"))
                                    Case 14 To 20
                                        externalVatNo = CStr(tripletexApi.GetVatId("31"))
                                    Case Else
                                        externalVatNo = CStr(tripletexApi.GetVatId("3"))
                                End Select
                            End If
                        End If
                        ' A positive VAT level replaces the account chosen above. It depends on
                        ' the customer's posting accounts as well as the VAT percentage.
                        Dim vatLevel = salesLine.Article.PostingGroup.GetVatLevel(salesLine.VatPercentage, invoiceOrder.GetCustomer().PostingFreeAccount, invoiceOrder.GetCustomer().PostingAccount, invoiceOrder.GetCustomer().PostingAccount2)
                        If vatLevel > 0 Then account = vatLevel
                        ' The product number includes the VAT percentage rounded to a whole
                        ' number. Article 123 at 25 percent becomes "P123-25", so one article sold
                        ' at several rates maps to several products.
                        Dim articleNo = $"P{salesLine.ArticleNo}-{salesLine.VatPercentage.ToString("0")}"
                        Dim tripletexArticleId1 As Integer = CInt(tripletexApi.EnsureProductId(articleNo, salesLine.Article.Name, tripletexApi.GetAccountId(account), externalVatNo))
                        If tripletexArticleId1 = -1 Then
                            If warnings.Count > 0 Then
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {articleNo}: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                            Else
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {articleNo}: {tripletexApi.LastErrorMessage}")
                            End If
                        Else
                            tripletexOrderLine = New Tripletex.OrderLine
                            tripletexOrderLine.count = salesLine.Count
                            ' For a line with a nonzero VatBase, a fixed note replaces the line
                            ' info and no discount is set. The price below is then divided only by
                            ' the count, unless the new line's discount already differs from 100
                            ' by default.
                            If salesLine.VatBase <> 0 Then
                                tripletexOrderLine.description = "NB! Avansemetoden er brukt. Denne linjen er ikke fradragsberettiget"
                            Else
                                If Not String.IsNullOrWhiteSpace(salesLine.Info) Then tripletexOrderLine.description = vbCrLf & salesLine.Info
                                tripletexOrderLine.discount = salesLine.Discount
                            End If
                            ' The taxable part is the VAT base plus VAT. It is grossed up for
                            ' discount and divided by count exactly like the VAT-free part.
                            tripletexOrderLine.unitPriceIncludingVatCurrency = vatBase + salesLine.VatAmount
                            If tripletexOrderLine.discount <> 100 Then tripletexOrderLine.unitPriceIncludingVatCurrency /= (1 - tripletexOrderLine.discount / 100)
                            If tripletexOrderLine.count <> 0 Then tripletexOrderLine.unitPriceIncludingVatCurrency /= tripletexOrderLine.count
                            tripletexOrderLine.product = New Tripletex.Product With {.id = tripletexArticleId1}
                            tripletexOrderLine.sortIndex = tripletexOrder.orderLines.Count
                            tripletexOrder.orderLines.Add(tripletexOrderLine)

                            ' Extra posting lines configured for this VAT percentage each produce
                            ' a balanced pair in the voucher: a credit of minus the amount and a
                            ' debit of plus the amount.
                            Dim lines = salesLine.Article.PostingGroup.GetPostingLines(salesLine.VatPercentage)
                            If lines.Count > 0 Then
                                For Each line In lines
                                    Dim amount As Decimal
                                    Select Case line.AmountField
                                        Case AmountField.Amount
                                            amount = salesLine.NetAmount
                                        Case AmountField.Cost
                                            amount = salesLine.Cost
                                        Case AmountField.Contribution
                                            amount = salesLine.NetIncome
                                        Case AmountField.Factor
                                            amount = salesLine.Count
                                        Case AmountField.Discount
                                            ' The discount amount is list value minus net. For net
                                            ' price 50, count 3 and net amount 135, that gives 150
                                            ' - 135 = 15.
                                            amount = salesLine.NetPrice * salesLine.Count - salesLine.NetAmount
                                    End Select
                                    ' The chosen amount is scaled by the line's factor before
                                    ' rounding. Factor 1 with AmountField Cost posts the plain
                                    ' cost, which is the only case where a customer extra account
                                    ' can apply.
                                    amount *= line.Factor

                                    ' Both sides are rounded to 2 decimals away from zero from the
                                    ' same amount, so they cancel exactly. An amount of 12.345
                                    ' becomes -12.35 on the credit side and 12.35 on the debit
                                    ' side.
                                    Dim posting = New Tripletex.Posting With {.description = $"Ekstraføring ordre {invoiceOrder.ID}",
                                        .amountGross = Decimal.Round(-amount, 2, MidpointRounding.AwayFromZero),
                                        .amountGrossCurrency = .amountGross}
                                    ' Credit 1 posts to account 1500 with the customer attached,
                                    ' and credit 2 is rejected. Credits from 4000 to 4999 may be
                                    ' redirected to the customer's extra account. Any other value
                                    ' is used as an account number.
                                    Select Case line.Credit
                                        Case 1 ' kunde
                                            posting.account.id = tripletexApi.GetAccountId(1500)
                                            posting.customer = New Tripletex.CustomerSupplier With {.id = customerId}
                                        Case 2 ' leverandør
                                            If warnings.Count > 0 Then
                                                Throw New WarningException($"Støtter ikke ekstraføringer på leverandør mot Tripletex{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                                            Else
                                                Throw New WarningException("Støtter ikke ekstraføringer på leverandør mot Tripletex")
                                            End If
                                        Case 4000 To 4999
                                            If invoiceOrder.GetCustomer().PostingExtraAccount > 0 AndAlso line.AmountField = AmountField.Cost AndAlso line.Factor = 1 Then
                                                posting.account.id = tripletexApi.GetAccountId(invoiceOrder.GetCustomer().PostingExtraAccount)
                                            Else
                                                posting.account.id = tripletexApi.GetAccountId(line.Credit)
                                            End If
                                        Case Else
                                            posting.account.id = tripletexApi.GetAccountId(line.Credit)
                                    End Select
                                    ' Department and project are carried from the sales line onto
                                    ' the posting only when their ids are positive. The service
                                    ' ids are resolved by department and project number.
                                    If salesLine.Department.ID > 0 Then posting.department = New Tripletex.Department With {.id = tripletexApi.GetDepartmentId(salesLine.Department.DepartmentNo)}
                                    If salesLine.Project.ID > 0 Then posting.project = New Tripletex.Project With {.id = tripletexApi.GetProjectId(salesLine.Project.ProjectNo)}
                                    ' Row numbers start at 1 and follow the order of addition
                                    ' across all orders of the invoice.
                                    posting.row = voucher.postings.Count + 1
                                    voucher.postings.Add(posting)

                                    posting = New Tripletex.Posting With {.description = $"Ekstraføring ordre {invoiceOrder.ID}",
                                        .amountGross = Decimal.Round(amount, 2, MidpointRounding.AwayFromZero),
                                        .amountGrossCurrency = .amountGross}
                                    ' The debit side mirrors the credit side's account rules,
                                    ' using line.Debit and the positive amount.
                                    Select Case line.Debit
                                        Case 1 ' kunde
                                            posting.account.id = tripletexApi.GetAccountId(1500)
                                            posting.customer = New Tripletex.CustomerSupplier With {.id = customerId}
                                        Case 2 ' leverandør
                                            If warnings.Count > 0 Then
                                                Throw New WarningException($"Støtter ikke ekstraføringer på leverandør mot Tripletex{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                                            Else
                                                Throw New WarningException("Støtter ikke ekstraføringer på leverandør mot Tripletex")
                                            End If
                                        Case 4000 To 4999
                                            If invoiceOrder.GetCustomer().PostingExtraAccount > 0 AndAlso line.AmountField = AmountField.Cost AndAlso line.Factor = 1 Then
                                                posting.account.id = tripletexApi.GetAccountId(invoiceOrder.GetCustomer().PostingExtraAccount)
                                            Else
                                                posting.account.id = tripletexApi.GetAccountId(line.Debit)
                                            End If
                                        Case Else
                                            posting.account.id = tripletexApi.GetAccountId(line.Debit)
                                    End Select
                                    If salesLine.Department.ID > 0 Then posting.department = New Tripletex.Department With {.id = tripletexApi.GetDepartmentId(salesLine.Department.DepartmentNo)}
                                    If salesLine.Project.ID > 0 Then posting.project = New Tripletex.Project With {.id = tripletexApi.GetProjectId(salesLine.Project.ProjectNo)}
                                    posting.row = voucher.postings.Count + 1
                                    voucher.postings.Add(posting)
                                Next
                            End If
                        End If
                    Next
                    ' A nonzero invoice fee adds one product line per order, with a product per
                    ' fee VAT rate, for example "PGebyr-25". A fee without VAT uses the free fee
                    ' account and code "5".
                    If invoiceOrder.InvoiceFeeAmount <> 0 Then
                        Dim externalArticleNo = $"PGebyr-{invoiceOrder.InvoiceFeeVat.ToString("0")}"
                        Dim tripletexArticleId As Integer
                        If invoiceOrder.InvoiceFeeVat = 0 Then
                            tripletexArticleId = CInt(tripletexApi.EnsureProductId(externalArticleNo, printSetup.InvoiceFeeName, tripletexApi.GetAccountId(setupGeneral.InvoiceFeeFreeAccount), "5"))
                        Else
                            ' The VAT code comes from the configured fee VAT record. When that is
                            ' blank, it falls back to the same percentage bands as sales lines,
                            ' keyed on the order's fee VAT.
                            Dim externalVatCode = Cache(Of Vat).GetID(setupGeneral.InvoiceFeeVatID).ExternalVatCode
                            If String.IsNullOrWhiteSpace(externalVatCode) Then
                                Select Case invoiceOrder.InvoiceFeeVat
                                    Case 6 To 14
                                        externalVatCode = CStr(tripletexApi.GetVatId("33"))
                                    Case 14 To 20
                                        externalVatCode = CStr(tripletexApi.GetVatId("31"))
                                    Case Else
                                        externalVatCode = CStr(tripletexApi.GetVatId("3"))
                                End Select
                            End If
                            tripletexArticleId = CInt(tripletexApi.EnsureProductId(externalArticleNo, printSetup.InvoiceFeeName, tripletexApi.GetAccountId(setupGeneral.InvoiceFeeAccount), externalVatCode))
                        End If
                        If tripletexArticleId = -1 Then
                            If warnings.Count > 0 Then
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {externalArticleNo}: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                            Else
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {externalArticleNo}: {tripletexApi.LastErrorMessage}")
                            End If
                        Else
                            tripletexOrderLine = New Tripletex.OrderLine With {.product = New Tripletex.Product With {.id = tripletexArticleId}, .count = 1}
                            ' The fee is sent including VAT. A fee of 50 at 25 percent VAT gives
                            ' 50 × 1.25 = 62.5 with count 1.
                            tripletexOrderLine.unitPriceIncludingVatCurrency = invoiceOrder.InvoiceFeeAmount * (1 + invoiceOrder.InvoiceFeeVat / 100)
                            tripletexOrderLine.sortIndex = tripletexOrder.orderLines.Count
                            tripletexOrder.orderLines.Add(tripletexOrderLine)
                        End If
                    End If
                Next
                ' The invoice is posted before its voucher. If the voucher then fails, the invoice
                ' is already uploaded, and the error text lists it through the event just added.
                If tripletexApi.PostInvoice(tripletexInvoice) = -1 Then
                    If warnings.Count > 0 Then
                        Throw New WarningException($"Feil ved opprettelse av faktura {tripletexInvoice.invoiceNumber}: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                    Else
                        Throw New WarningException($"Feil ved opprettelse av faktura {tripletexInvoice.invoiceNumber}: {tripletexApi.LastErrorMessage}")
                    End If
                Else
                    warnings.Add($"+ Faktura {tripletexInvoice.invoiceNumber} lastet opp OK")
                End If
                If voucher.postings.Count > 0 Then
                    Dim voucherId = tripletexApi.PostVoucher(voucher, Nothing)
                    If voucherId = -1 Then
                        If warnings.Count > 0 Then
                            Throw New WarningException($"Feil ved opprettelse av bilag med ekstraføringer til faktura {tripletexInvoice.invoiceNumber}: {tripletexApi.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, warnings)}")
                        Else
                            Throw New WarningException($"Feil ved opprettelse av bilag med ekstraføringer til faktura {tripletexInvoice.invoiceNumber}: {tripletexApi.LastErrorMessage}")
                        End If
                    Else
                        warnings.Add($"+ Bilag med ekstraføringer til faktura {tripletexInvoice.invoiceNumber} lastet opp med bilagsnummer {voucherId}")
                    End If
                End If
            Next

            ' The log file is written only when at least one invoice went through. It sits in the
            ' import file's folder and overwrites any earlier log of the same name. An empty order
            ' batch returns Nothing.
            If warnings.Count > 0 Then
                Dim importerFile = Path.Combine(Path.GetDirectoryName(filename), "Importmeldinger.txt")
                File.WriteAllLines(importerFile, warnings)
                Return importerFile
            Else
                Return Nothing
            End If
        Else
            Throw New WarningException("Kunne ikke logge inn på Tripletex: " & tripletexApi.LastErrorMessage)
        End If
    End Function

#End Region

End Class
