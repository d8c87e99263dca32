' Uploads a batch of orders to the Tripletex accounting service, producing one customer invoice
' per invoice number and, where posting groups ask for it, a separate voucher of extra postings.
' Orders are grouped by invoice number, and each group's first order supplies the customer, dates,
' KID and delivery date. Every order line becomes one or two product lines on a single order
' inside the invoice. The invoice is posted before its voucher. Each success is appended to a
' running log, which is embedded in any later error and finally written to a text file next to the
' input file.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

Imports PELLANOR

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Returns the path of the written message file, or Nothing when no invoice was processed;
    ''' every failure is raised as a WarningException. Invoices posted before a failure stay posted,
    ''' which is why each error message carries the log of what already succeeded.
    ''' </summary>
    Private Shared Function PostInvoicesToTripletex(filename As String, orders As SmartList(Of Order), employeeToken As String) As String
        ' SetupPrinting supplies the invoice text, the fee name and the project-info switch. Setup
        ' supplies the invoice fee accounts and the fee VAT id.
        Dim setup As New SetupPrinting, accountSetup As New Setup
        ' The fee name labels the fee product created further down, so an empty setting is
        ' replaced by a fixed default before any product is ensured.
        If String.IsNullOrWhiteSpace(setup.InvoiceFeeName) Then setup.InvoiceFeeName = "Ekspedisjonsgebyr"

        Dim tx As New Tripletex
        ' Everything below needs a logged-in session; a failed Connect goes straight to the
        ' exception at the end.
        If tx.Connect(employeeToken) Then

            ' group orders per invoice number
            Dim invoices As New Dictionary(Of Integer, List(Of Order))
            ' Groups orders sharing an invoice number into one list. A list is created only when
            ' its first order is added, so no group is ever empty and Value(0) below is always
            ' present.
            For Each order In orders
                Dim invList As List(Of Order) = Nothing
                If Not invoices.TryGetValue(order.InvoiceNo, invList) Then
                    invList = New List(Of Order)
                    invoices.Add(order.InvoiceNo, invList)
                End If
                invList.Add(order)
            Next

            ' Holds one line per successful upload. It is embedded in later exception messages and
            ' becomes the message file.
            Dim logLines As New List(Of String)
            For Each invKvp In invoices

                ' voucher, post additional invoice lines for an existing customer invoice
                Dim voucher As New Tripletex.Voucher
                ' The voucher carries the extra postings. It is only sent if at least one posting
                ' line produces entries.
                voucher.date = invKvp.Value(0).InvoiceDate
                voucher.year = invKvp.Value(0).InvoiceDate?.Year
                voucher.description = String.Format("Ekstraføringer til faktura {0}", invKvp.Value(0).InvoiceNo)

                ' invoice, post customer invoice
                Dim invoice As New Tripletex.Invoice
                ' A negative result is a lookup error, and zero means the customer does not exist
                ' yet and must be created. A positive id is used as is.
                Dim customerId As Integer = tx.GetCustomerId(invKvp.Value(0).GetCustomer.CustomerNo, False)
                If customerId < 0 Then
                    If logLines.Count > 0 Then
                        Throw New WarningException($"Feil ved søk på kunde: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                    Else
                        Throw New WarningException($"Feil ved søk på kunde: {tx.LastErrorMessage}")
                    End If
                ElseIf customerId = 0 Then
                    ' PostCustomer also signals failure with a negative id, which is checked on
                    ' the next line.
                    customerId = tx.PostCustomer(invKvp.Value(0).GetCustomer)
                    If customerId < 0 Then
                        If logLines.Count > 0 Then
                            Throw New WarningException($"Feil ved opprettelse av kunde {invKvp.Value(0).GetCustomer.CustomerNo}: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                        Else
                            Throw New WarningException($"Feil ved opprettelse av kunde {invKvp.Value(0).GetCustomer.CustomerNo}: {tx.LastErrorMessage}")
                        End If
                    End If
                End If
                ' The local invoice number is reused as the remote invoice number.
                invoice.invoiceNumber = invKvp.Key
                ' InvoiceDate and DueDate are read with .Value, so an order with either one empty
                ' throws here rather than posting an undated invoice.
                invoice.invoiceDate = invKvp.Value(0).InvoiceDate.Value
                invoice.invoiceDueDate = invKvp.Value(0).DueDate.Value
                invoice.comment = setup.InvoiceText
                invoice.customer = New Tripletex.CustomerSupplier With {.id = customerId}
                ' The KID is set only when the first order has one.
                If Not String.IsNullOrWhiteSpace(invKvp.Value(0).KidCode) Then invoice.kid = invKvp.Value(0).KidCode
                invoice.orders = New List(Of Tripletex.Order)

                ' create a single order for the invoice
                Dim txOrder As New Tripletex.Order
                txOrder.customer = New Tripletex.CustomerSupplier With {.id = customerId}
                ' Falls back to the order date when the first order has no delivery date.
                txOrder.deliveryDate = invKvp.Value(0).DeliveryDate.GetValueOrDefault(invKvp.Value(0).OrderDate)
                txOrder.orderDate = invKvp.Value(0).OrderDate
                txOrder.orderLines = New List(Of Tripletex.OrderLine)
                invoice.orders.Add(txOrder)

                For Each order In invKvp.Value
                    ' order lines
                    Dim txOrderLine As New Tripletex.OrderLine

                    ' With several orders on one invoice, each order's identity (number, date,
                    ' references, project, our contact) goes into text-only header lines. With a
                    ' single order, the same data goes into the order's own fields in the Else
                    ' branch.
                    If invKvp.Value.Count > 1 Then
                        txOrderLine = New Tripletex.OrderLine
                        ' Header text is localized in the customer's language, through the
                        ' printing resource strings.
                        Dim ollang As CultureInfo = RegionalInfo.GetCultureInfo(order.GetCustomer.Language)
                        txOrderLine.description = "-= Galderel " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", ollang) & " " & order.ID & " - " & order.OrderDate.ToString("d", ollang) & " =-"
                        Dim orInfo As New List(Of String)
                        If Not String.IsNullOrWhiteSpace(order.Reference) Then
                            orInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", ollang) & ": " & order.Reference)
                        End If
                        If Not String.IsNullOrWhiteSpace(order.YourRef) Then
                            orInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("YourRef", ollang) & ": " & order.YourRef)
                        End If
                        ' Project details are added only for a real project (ID > 0) and only when
                        ' the setup does not suppress project info on invoices.
                        If order.Project.ID > 0 AndAlso setup.NoInvoiceProjectInfo = False Then
                            orInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", ollang) & ": " & order.Project.ProjectNo & " " & order.Project.Name & ", " & order.Project.Description)
                        End If
                        orInfo.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", ollang) & ": " & order.Employee.Name)
                        ' The first line of the header holds the order number and date. The second
                        ' line joins the collected fields with commas.
                        txOrderLine.description &= vbCrLf & String.Join(", ", orInfo)
                        txOrderLine.sortIndex = txOrder.orderLines.Count
                        txOrder.orderLines.Add(txOrderLine)

                        ' Order info is split on CRLF or LF, and blank lines are dropped. A "---"
                        ' separator line comes first, then each remaining line becomes its own
                        ' text-only order line.
                        If Not String.IsNullOrWhiteSpace(order.Info) Then
                            txOrderLine = New Tripletex.OrderLine
                            txOrderLine.description = "---"
                            txOrderLine.sortIndex = txOrder.orderLines.Count
                            txOrder.orderLines.Add(txOrderLine)
                            For Each ordLine In order.Info.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                                If Not String.IsNullOrWhiteSpace(ordLine) Then
                                    txOrderLine = New Tripletex.OrderLine
                                    txOrderLine.description = ordLine
                                    txOrderLine.sortIndex = txOrder.orderLines.Count
                                    txOrder.orderLines.Add(txOrderLine)
                                End If
                            Next
                        End If
                    Else
                        ' Single-order invoice: the order number and free-text info go into the
                        ' invoice comment instead of separate lines.
                        txOrder.invoiceComment = "Galderel ordre nr: " & order.ID & vbCrLf & order.Info
                        If Not String.IsNullOrWhiteSpace(order.Reference) Then txOrder.reference = order.Reference
                        txOrder.ourContact = New Tripletex.Contact
                        ' Names are split at the last space, so "First Middle Last" gives first
                        ' name "First Middle" and last name "Last". A name without a space is
                        ' passed whole as the first name.
                        Dim cnInd As Integer = order.Employee.Name.LastIndexOf(" "c)
                        If cnInd < 0 Then
                            ' Our own employee contact is ensured with 0 as the third argument.
                            ' The customer's reference contact below passes the customer id
                            ' instead.
                            txOrder.ourContact.id = tx.EnsureContactId(order.Employee.Name, String.Empty, 0)
                        Else
                            txOrder.ourContact.id = tx.EnsureContactId(order.Employee.Name.Substring(0, cnInd), order.Employee.Name.Substring(cnInd + 1), 0)
                        End If
                        If Not String.IsNullOrWhiteSpace(order.YourRef) Then
                            txOrder.contact = New Tripletex.Contact
                            cnInd = order.YourRef.LastIndexOf(" "c)
                            If cnInd < 0 Then
                                txOrder.contact.id = tx.EnsureContactId(order.YourRef, String.Empty, customerId)
                            Else
                                txOrder.contact.id = tx.EnsureContactId(order.YourRef.Substring(0, cnInd), order.YourRef.Substring(cnInd + 1), customerId)
                            End If
                        End If
                    End If

                    ' order line postings
                    For Each odLine In order.OrderLines
                        ' When the VAT base differs from the net amount, the line is split in two.
                        ' The difference (net − VAT base) goes on a product using the free account
                        ' and free VAT code, and the VAT base goes on the VAT-bearing product
                        ' below. For example, net 1000 with VAT base 200 gives a free line of 800
                        ' and a VAT line of 200 plus the line's VAT amount.
                        Dim vatBase = PostingGroup.GetVatBase(odLine.NetAmount, odLine.Cost, odLine.VatBase)
                        If vatBase <> odLine.NetAmount Then
                            Dim postingAccountId = odLine.Article.PostingGroup.FreeAccount
                            ' A customer-level free account, when set, overrides the posting
                            ' group's free account.
                            If order.GetCustomer.PostingFreeAccount > 0 Then postingAccountId = order.GetCustomer.PostingFreeAccount
                            Dim freeVatCode As String = odLine.Article.PostingGroup.FreeVatCode
                            If String.IsNullOrWhiteSpace(freeVatCode) Then freeVatCode = "5"
                            ' Free-part products are keyed "P{ArticleNo}-0", which keeps them
                            ' apart from the VAT-rate products keyed "P{ArticleNo}-{rate}" below.
                            Dim productRef = $"P{odLine.ArticleNo}-0", productId As Integer
                            productId = tx.EnsureProductId(productRef, odLine.Article.Name, tx.GetAccountId(postingAccountId), freeVatCode)
                            ' EnsureProductId returns -1 on failure, and the same check follows
                            ' every product lookup in this method.
                            If productId = -1 Then
                                If logLines.Count > 0 Then
                                    Throw New WarningException($"Feil ved søk/opprettelse av vare {productRef}: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                                Else
                                    Throw New WarningException($"Feil ved søk/opprettelse av vare {productRef}: {tx.LastErrorMessage}")
                                End If
                            End If

                            txOrderLine = New Tripletex.OrderLine
                            txOrderLine.count = odLine.Count
                            If Not String.IsNullOrWhiteSpace(odLine.Info) Then txOrderLine.description = vbCrLf & odLine.Info
                            txOrderLine.discount = odLine.Discount
                            txOrderLine.unitPriceIncludingVatCurrency = odLine.NetAmount - vatBase
                            ' Prices are grossed up so that the remote system's discount brings
                            ' them back to the local amount. Amount 800, discount 20 and count 4
                            ' give 800 / 0.8 = 1000, then 1000 / 4 = 250 per unit, and 4 × 250 ×
                            ' 0.8 = 800. The discount of 100 and count of 0 cases skip their
                            ' division to avoid dividing by zero.
                            If txOrderLine.discount <> 100 Then txOrderLine.unitPriceIncludingVatCurrency /= (1 - txOrderLine.discount / 100)
                            If txOrderLine.count <> 0 Then txOrderLine.unitPriceIncludingVatCurrency /= txOrderLine.count
                            txOrderLine.product = New Tripletex.Product With {.id = productId}
                            txOrderLine.sortIndex = txOrder.orderLines.Count
                            txOrder.orderLines.Add(txOrderLine)
                        End If

                        ' line for the vat base
                        Dim vatAccountId = odLine.Article.PostingGroup.GetAccount(odLine.VatPercentage)
                        Dim vatId = odLine.Article.PostingGroup.GetVatID(odLine.VatPercentage)
                        Dim vatCode As String
                        ' A VAT id of 0 means no VAT entry, so the group's free VAT code is used,
                        ' or "5" when that is empty.
                        If vatId = 0 Then
                            vatCode = odLine.Article.PostingGroup.FreeVatCode
                            If String.IsNullOrWhiteSpace(vatCode) Then vatCode = "5"
                        Else
                            ' A configured external VAT code on the cached VAT entry wins.
                            ' Otherwise a code is picked by rate and resolved through GetVatId.
                            vatCode = Cache(Of Vat).GetID(vatId).ExternalVatCode
                            If String.IsNullOrWhiteSpace(vatCode) Then
                                ' Select Case takes the first match, so a rate of exactly 14 falls
                                ' in 6 To 14, not 14 To 20. Rates outside 6–20, such as 25, take
                                ' the Else branch.
                                Select Case Cache(Of Vat).GetID(vatId).Percentage
                                    Case 6 To 14
                                        vatCode = tx.GetVatId("33")
                                    Case 14 To 20
                                        vatCode = tx.GetVatId("31")
                                    Case Else
                                        vatCode = tx.GetVatId("3")
                                End Select
                            End If
                        End If
                        ' A positive VAT-level account, chosen from the customer's posting
                        ' accounts, replaces the group account for this line.
                        Dim levelId = odLine.Article.PostingGroup.GetVatLevel(odLine.VatPercentage, order.GetCustomer.PostingFreeAccount, order.GetCustomer.PostingAccount, order.GetCustomer.PostingAccount2)
                        If levelId > 0 Then vatAccountId = levelId
                        ' The VAT rate is formatted with no decimals, so article 1234 at 25 %
                        ' becomes "P1234-25". One product exists per article and rate.
                        Dim vatProdRef = $"P{odLine.ArticleNo}-{odLine.VatPercentage.ToString("0")}", vatProdId As Integer
                        vatProdId = tx.EnsureProductId(vatProdRef, odLine.Article.Name, tx.GetAccountId(vatAccountId), vatCode)
                        If vatProdId = -1 Then
                            If logLines.Count > 0 Then
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {vatProdRef}: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                            Else
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {vatProdRef}: {tx.LastErrorMessage}")
                            End If
                        End If

                        txOrderLine = New Tripletex.OrderLine
                        txOrderLine.count = odLine.Count
                        ' For a VAT base other than Normal, the line gets a fixed note in place of
                        ' the line info, and no discount is set on it.
                        If odLine.VatBase <> PostingGroup.VatBaseEnum.Normal Then
                            txOrderLine.description = "NB! Avansemetoden er brukt. Denne linjen er ikke fradragsberettiget"
                        Else
                            If Not String.IsNullOrWhiteSpace(odLine.Info) Then txOrderLine.description = vbCrLf & odLine.Info
                            txOrderLine.discount = odLine.Discount
                        End If
                        ' The VAT line's price includes VAT: VAT base plus VAT amount. Together
                        ' with the free line above, the lines add up to net amount plus VAT. The
                        ' same discount and count gross-up as above follows.
                        txOrderLine.unitPriceIncludingVatCurrency = vatBase + odLine.VatAmount
                        If txOrderLine.discount <> 100 Then txOrderLine.unitPriceIncludingVatCurrency /= (1 - txOrderLine.discount / 100)
                        If txOrderLine.count <> 0 Then txOrderLine.unitPriceIncludingVatCurrency /= txOrderLine.count
                        txOrderLine.product = New Tripletex.Product With {.id = vatProdId}
                        txOrderLine.sortIndex = txOrder.orderLines.Count
                        txOrder.orderLines.Add(txOrderLine)

                        ' extra postings
                        Dim postingLines = odLine.Article.PostingGroup.GetPostingLines(odLine.VatPercentage)
                        If postingLines.Count > 0 Then
                            For Each postingLine In postingLines
                                Dim postingAmount As Decimal
                                ' Picks which line value the posting line is based on. Discount is
                                ' list value minus net, so net price 100, count 3 and net 270 give
                                ' 30.
                                Select Case postingLine.AmountField
                                    Case AmountField.Amount : postingAmount = odLine.NetAmount
                                    Case AmountField.Cost : postingAmount = odLine.Cost
                                    Case AmountField.Contribution : postingAmount = odLine.NetIncome
                                    Case AmountField.Factor : postingAmount = odLine.Count
                                    Case AmountField.Discount : postingAmount = odLine.NetPrice * odLine.Count - odLine.NetAmount
                                End Select
                                ' The posting line's factor scales the chosen amount before
                                ' rounding.
                                postingAmount *= postingLine.Factor

                                Dim posting As New Tripletex.Posting
                                posting.description = $"Ekstraføring ordre {order.ID}"
                                ' Both entries round to 2 decimals away from zero on the same
                                ' magnitude, so −150.005 becomes −150.01 and +150.005 becomes
                                ' +150.01, and the pair still nets to zero.
                                posting.amountGross = Decimal.Round(-postingAmount, 2, MidpointRounding.AwayFromZero)
                                posting.amountGrossCurrency = posting.amountGross
                                ' Account code 1 means the customer ledger: account 1500, tagged
                                ' with this customer. Code 2, the supplier side, is rejected.
                                ' Codes 4000–4999 are replaced by the customer's extra account
                                ' only for cost-based lines with factor 1. Any other code is used
                                ' as the account number.
                                Select Case postingLine.Credit
                                    Case 1
                                        posting.account.id = tx.GetAccountId(1500)
                                        posting.customer = New Tripletex.CustomerSupplier
                                        posting.customer.id = customerId
                                    Case 2
                                        If logLines.Count > 0 Then
                                            Throw New WarningException($"Støtter ikke ekstraføringer på leverandør mot Tripletex{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                                        Else
                                            Throw New WarningException("Støtter ikke ekstraføringer på leverandør mot Tripletex")
                                        End If
                                    Case 4000 To 4999
                                        If order.GetCustomer.PostingExtraAccount > 0 AndAlso postingLine.AmountField = AmountField.Cost AndAlso postingLine.Factor = 1 Then
                                            posting.account.id = tx.GetAccountId(order.GetCustomer.PostingExtraAccount)
                                        Else
                                            posting.account.id = tx.GetAccountId(postingLine.Credit)
                                        End If
                                    Case Else
                                        posting.account.id = tx.GetAccountId(postingLine.Credit)
                                End Select
                                ' The department and project tags are copied from the order line
                                ' when it has a real one (ID > 0), resolved by number on the
                                ' remote side.
                                If odLine.Department.ID > 0 Then
                                    posting.department = New Tripletex.Department
                                    posting.department.id = tx.GetDepartmentId(odLine.Department.DepartmentNo)
                                End If
                                If odLine.Project.ID > 0 Then
                                    posting.project = New Tripletex.Project
                                    posting.project.id = tx.GetProjectId(odLine.Project.ProjectNo)
                                End If
                                ' Voucher rows are numbered from 1 in the order entries are added,
                                ' across all orders and lines of this invoice.
                                posting.row = voucher.postings.Count + 1
                                voucher.postings.Add(posting)
                                ' Debit side of the same pair: same description and tagging rules,
                                ' positive amount, and the account taken from the posting line's
                                ' debit code.
                                posting = New Tripletex.Posting
                                posting.description = $"Ekstraføring ordre {order.ID}"
                                posting.amountGross = Decimal.Round(postingAmount, 2, MidpointRounding.AwayFromZero)
                                posting.amountGrossCurrency = posting.amountGross
                                Select Case postingLine.Debit
                                    Case 1
                                        posting.account.id = tx.GetAccountId(1500)
                                        posting.customer = New Tripletex.CustomerSupplier
                                        posting.customer.id = customerId
                                    Case 2
                                        If logLines.Count > 0 Then
                                            Throw New WarningException($"Støtter ikke ekstraføringer på leverandør mot Tripletex{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                                        Else
                                            Throw New WarningException("Støtter ikke ekstraføringer på leverandør mot Tripletex")
                                        End If
                                    Case 4000 To 4999
                                        If order.GetCustomer.PostingExtraAccount > 0 AndAlso postingLine.AmountField = AmountField.Cost AndAlso postingLine.Factor = 1 Then
                                            posting.account.id = tx.GetAccountId(order.GetCustomer.PostingExtraAccount)
                                        Else
                                            posting.account.id = tx.GetAccountId(postingLine.Debit)
                                        End If
                                    Case Else
                                        posting.account.id = tx.GetAccountId(postingLine.Debit)
                                End Select
                                If odLine.Department.ID > 0 Then
                                    posting.department = New Tripletex.Department
                                    posting.department.id = tx.GetDepartmentId(odLine.Department.DepartmentNo)
                                End If
                                If odLine.Project.ID > 0 Then
                                    posting.project = New Tripletex.Project
                                    posting.project.id = tx.GetProjectId(odLine.Project.ProjectNo)
                                End If
                                posting.row = voucher.postings.Count + 1
                                voucher.postings.Add(posting)
                            Next
                        End If
                    Next

                    ' An order with a non-zero invoice fee adds a fee product line. Each order in
                    ' the group can add its own fee line.
                    If order.InvoiceFeeAmount <> 0 Then
                        ' Fee products are keyed by VAT rate, for example "PGebyr-25". A zero rate
                        ' uses the fee's free account with VAT code "5".
                        Dim invFeeProdRef = $"PGebyr-{order.InvoiceFeeVat.ToString("0")}", invFeeProdId As Integer
                        If order.InvoiceFeeVat = 0 Then
                            invFeeProdId = tx.EnsureProductId(invFeeProdRef, setup.InvoiceFeeName, tx.GetAccountId(accountSetup.InvoiceFeeFreeAccount), "5")
                        Else
                            ' The fee's external VAT code is taken from the VAT entry configured
                            ' in Setup. When that is empty, the code falls back by the order's fee
                            ' rate, using the same ranges as the order lines.
                            Dim invFeeVatCode = Cache(Of Vat).GetID(accountSetup.InvoiceFeeVatID).ExternalVatCode
                            If String.IsNullOrWhiteSpace(invFeeVatCode) Then
                                Select Case order.InvoiceFeeVat
                                    Case 6 To 14
                                        invFeeVatCode = tx.GetVatId("33")
                                    Case 14 To 20
                                        invFeeVatCode = tx.GetVatId("31")
                                    Case Else
                                        invFeeVatCode = tx.GetVatId("3")
                                End Select
                            End If
                            invFeeProdId = tx.EnsureProductId(invFeeProdRef, setup.InvoiceFeeName, tx.GetAccountId(accountSetup.InvoiceFeeAccount), invFeeVatCode)
                        End If
                        If invFeeProdId = -1 Then
                            If logLines.Count > 0 Then
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {invFeeProdRef}: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                            Else
                                Throw New WarningException($"Feil ved søk/opprettelse av vare {invFeeProdRef}: {tx.LastErrorMessage}")
                            End If
                        End If

                        txOrderLine = New Tripletex.OrderLine
                        txOrderLine.product = New Tripletex.Product With {.id = invFeeProdId}
                        txOrderLine.count = 1
                        ' The fee amount is net, so it is grossed up by its VAT rate: 50 at 25 %
                        ' gives 62.5.
                        txOrderLine.unitPriceIncludingVatCurrency = order.InvoiceFeeAmount * (1 + order.InvoiceFeeVat / 100)
                        txOrderLine.sortIndex = txOrder.orderLines.Count
                        txOrder.orderLines.Add(txOrderLine)
                    End If

                Next

                ' The invoice is posted before the voucher. If the voucher then fails, the invoice
                ' is already uploaded and appears in the error's log.
                If tx.PostInvoice(invoice) = -1 Then
                    If logLines.Count > 0 Then
                        Throw New WarningException($"Feil ved opprettelse av faktura {invoice.invoiceNumber}: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                    Else
                        Throw New WarningException($"Feil ved opprettelse av faktura {invoice.invoiceNumber}: {tx.LastErrorMessage}")
                    End If
                End If
                ' A log entry is added only after a successful post. The log therefore lists
                ' exactly what has been uploaded so far.
                logLines.Add($"+ Faktura {invoice.invoiceNumber} lastet opp OK")

                ' A voucher is sent only when some posting group produced extra postings. The
                ' voucher number returned is logged.
                If voucher.postings.Count > 0 Then
                    Dim vchNo As Integer = tx.PostVoucher(voucher, Nothing)
                    If vchNo = -1 Then
                        If logLines.Count > 0 Then
                            Throw New WarningException($"Feil ved opprettelse av bilag med ekstraføringer til faktura {invoice.invoiceNumber}: {tx.LastErrorMessage}{vbCrLf}Hendelser før feilen:{vbCrLf}{String.Join(vbCrLf, logLines)}")
                        Else
                            Throw New WarningException($"Feil ved opprettelse av bilag med ekstraføringer til faktura {invoice.invoiceNumber}: {tx.LastErrorMessage}")
                        End If
                    End If
                    logLines.Add($"+ Bilag med ekstraføringer til faktura {invoice.invoiceNumber} lastet opp med bilagsnummer {vchNo}")
                End If
            Next

            ' Every processed invoice either throws or adds a log line, so an empty log means no
            ' orders were given. The file is written next to the input file, and an existing file
            ' there is overwritten.
            If logLines.Count > 0 Then
                Dim importmsgFile = Path.Combine(Path.GetDirectoryName(filename), "Importmeldinger.txt")
                File.WriteAllLines(importmsgFile, logLines)
                Return importmsgFile
            Else
                Return Nothing
            End If
        Else
            ' Login failure aborts before any upload, with the service's last error message.
            Throw New WarningException("Kunne ikke logge inn på Tripletex: " & tx.LastErrorMessage)
        End If

    End Function

End Class
