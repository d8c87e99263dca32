' Exports a list of vouchers to semicolon-separated CSV files in code page 1252, in two layouts,
' and returns the written path. ProcountorToDisk sorts the list and writes row types by voucher
' origin: "M" rows for customer lines, an "N" header whenever the voucher number changes outside
' the invoice journal, plain posting rows, and dimension rows built by MakeProcountorDimension.
' Its buffered customer rows are written only after every other row. PowerOfficeGoToDisk writes a
' section marker and a column header, then one row per voucher in input order. ProcountorToDisk
' changes the caller's objects: it reorders the list and rewrites the account of some vouchers.
Imports System.Globalization
Imports System.IO
Imports PELLANOR

Partial Public Class ElectronicVouchers



    ''' <summary>
    ''' Skriver alle bilag som ikke er utskrifter til fil for import i Procountor
    ''' </summary>
    ''' <returns>Fullt navn på filen</returns>
    Private Shared Function ProcountorToDisk(ByVal FileName As String,
                                            ByVal Vouchers As List(Of Voucher)) As String

        Dim s As New Setup
        ' ChangeExtension swaps any existing extension, so "export.txt" becomes "export.csv" and
        ' "export" becomes "export.csv". The caller gets this adjusted name back.
        FileName = Path.ChangeExtension(FileName, ".csv")
        ' Passing False truncates an existing file at that path rather than appending to it.
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' Collects the row pairs made for customer lines from non-invoice origins. They are
        ' flushed after the main loop, so all of them land at the end of the file.
        Dim BrtoInvoices As New List(Of String)
        ' Sorts the caller's list in place using Voucher's own comparison. The "N" header logic
        ' further down depends on lines that share a voucher number sitting next to each other.
        Vouchers.Sort()
        ' Starts at 0, so the first voucher with a non-zero number always gets an "N" header.
        ' Voucher number 0 would never trigger one.
        Dim _CurrentVoucherNo As Integer
        Dim Line As List(Of String)
        ' With format "n", these settings give two decimals, a comma as the decimal mark and no
        ' thousands grouping: 1234.5 becomes "1234,50" and -800 becomes "-800,00".
        Dim nfi As New NumberFormatInfo
        nfi.NumberDecimalDigits = 2
        nfi.NumberDecimalSeparator = ","
        nfi.NumberGroupSeparator = String.Empty
        nfi.NegativeSign = "-"
        For Each v As Voucher In Vouchers
            ' Vouchers with a negative VAT code are left out of the export entirely.
            If v.VatCode < 0 Then Continue For
            ' The filter tests Amount, rounded half away from zero, while the rows write
            ' BrtoAmount. For example, 0.004 rounds to 0 and is skipped, but 0.005 rounds to 0.01
            ' and is kept.
            If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For

            Select Case v.VoucherOrigin
                Case VoucherOriginEnum.InvoiceJournal
                    ' A customer line from the invoice journal becomes a single "M" row, written
                    ' straight to the file. Every other invoice-journal line becomes a posting row
                    ' with its amount negated.
                    If v.AccountType = AccountTypeEnum.Customer Then
                        Line = New List(Of String)
                        Line.Add("M")
                        Line.Add(String.Empty) ' JournalCode 
                        ' The If operator with two arguments turns a Nothing KidCode into an empty
                        ' field.
                        Line.Add(If(v.KidCode, String.Empty)) ' DocumentNo = BankReferanse 
                        Line.Add(String.Empty) ' ContactCode
                        Line.Add(String.Empty) ' ContactName
                        Line.Add(String.Empty) ' ContactGroup
                        ' A customer counts as present only when the object is set and its ID is
                        ' positive. The same test guards every customer-derived field below.
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            Line.Add(v.Customer.Name) 'CostOrganizationCode
                        Else
                            Line.Add(String.Empty) 'CostOrganizationCode
                        End If
                        Line.Add(String.Empty) 'CostOrganizationGroup
                        Line.Add(String.Empty) ' ProjectCode
                        Line.Add("t") 'OpeningBalanceRow
                        ' The flag follows the sign of the gross amount: -500 gives "f" and 500
                        ' gives "t".
                        If v.BrtoAmount < 0 Then ' CreditInvoice
                            Line.Add("f")
                        Else
                            Line.Add("t")
                        End If
                        Line.Add(String.Empty) ' VoucherType
                        Line.Add(v.VoucherDate.ToString("dd.MM.yyyy")) ' VoucherDate
                        Line.Add(String.Empty) ' DocumnetNo
                        If v.DueDate.HasValue Then
                            Line.Add(v.DueDate.Value.ToString("dd.MM.yyyy")) ' DueDate
                        Else
                            Line.Add(String.Empty) ' DueDate
                        End If
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            ' Address parts are joined with backslashes. Backslashes inside each
                            ' part are first turned into forward slashes so that the separator
                            ' stays unambiguous.
                            Line.Add($"{v.Customer.MailingAddress.Replace("\", "/")}\{v.Customer.MailingZip.Replace("\", "/")}\{v.Customer.MailingCity.Replace("\", "/")}\{ObjectBase.IsNullOrEmpty(v.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") ' ContactAddress
                        Else
                            Line.Add(String.Empty) ' ContactAddress
                        End If
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            ' Same layout as the contact address, but prefixed with the customer
                            ' name.
                            Line.Add($"{v.Customer.Name.Replace("\", "/")}\{v.Customer.MailingAddress.Replace("\", "/")}\{v.Customer.MailingZip.Replace("\", "/")}\{v.Customer.MailingCity.Replace("\", "/")}\{ObjectBase.IsNullOrEmpty(v.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") ' CostorganizationAddress
                        Else
                            Line.Add(String.Empty) ' CostorganizationAddress
                        End If
                        Line.Add(String.Empty) ' PaymentMethod
                        Line.Add(String.Empty) ' OurReference
                        ' Slashes in the description become backslashes because " / " separates
                        ' the voucher number from the text. Voucher 1001 with "Rent 1/2" gives
                        ' "1001 / Rent 1\2".
                        Line.Add($"{v.VoucherNo} / {v.Description.Replace("/", "\")}") ' RowDescription
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            ' The invoice address is preferred, and the general e-mail is used
                            ' only when InvoiceEmail is Nothing or empty.
                            If String.IsNullOrEmpty(v.Customer.InvoiceEmail) Then
                                Line.Add(v.Customer.Email) ' InvoiceEmail
                            Else
                                Line.Add(v.Customer.InvoiceEmail) ' InvoiceEmail
                            End If
                        Else
                            Line.Add(String.Empty) ' InvoiceEmail
                        End If
                        Line.Add(String.Empty) ' InvoiceEmailSubject
                        Line.Add(String.Empty) ' CurrencyCode
                        Line.Add(v.BrtoAmount.ToString("n", nfi)) ' Value
                        Line.Add(String.Empty) ' ExchangeRate
                        Line.Add("6") 'ExclusiveVatFlag
                        Line.Add(String.Empty) ' SalesExclusiveVatFlag
                        Line.Add(String.Empty) ' BaseCurrencyAmount
                        Line.Add(String.Empty) ' VatRate
                        Line.Add(String.Empty) ' VatCode
                        Line.Add(String.Empty) ' VatIdNumber
                        ' Account is numeric (it is compared with 3000 below) but is added to a
                        ' List(Of String). This relies on Visual Basic's implicit conversion to
                        ' text.
                        Line.Add(v.Account) ' AccountCode debit
                        Line.Add(String.Empty) ' AccountContactCode
                        Line.Add(String.Empty) ' AccountContact
                        Line.Add(String.Empty) ' AccountProjectCode
                        Line.Add(String.Empty) ' AccountDate
                        Line.Add(String.Empty) ' AccountPaymentDue
                        Line.Add(String.Empty) ' AccountSettlementNumber
                        Line.Add(v.VoucherNo) ' AccountDocumentNumber
                        Line.Add(String.Empty) ' CopyRowDescriptionToAccountFlag
                        Line.Add(String.Empty) ' OurReference
                        Line.Add(String.Empty) ' TheirsReference
                        Line.Add(String.Empty) ' TheirsReference
                        Line.Add(String.Empty) ' BaseCurrencyAmount
                        Line.Add(String.Empty) ' PaymentBatchId
                        If v.AccountType = AccountTypeEnum.BaseAccount AndAlso v.Account >= 3000 Then ' CostOrganizationType, Sale in base accounts. Sales is for base accounts from 3000 and up
                            Line.Add("S")
                            Line.Add(If(v.VatCode = 0, "vat_34", "vat_1"))
                        Else
                            Line.Add(String.Empty)
                            Line.Add(String.Empty)
                        End If
                        ' Written immediately, so this row stays in sorted order with the rest of
                        ' the invoice journal.
                        sw.WriteLine(MakeCsv(Line, ";"c))
                    Else ' Debit 
                        ' This row has a different, shorter column layout than the "M" row: it is
                        ' a posting row keyed to the voucher's own account.
                        Line = New List(Of String)
                        Line.Add(String.Empty) ' JournalCode 
                        Line.Add($"{v.VoucherNo} / {v.Description.Replace("/", "\")}") ' RowDescription
                        Line.Add(String.Empty) ' ContactCode
                        Line.Add(String.Empty) ' ContactName
                        Line.Add(String.Empty) ' CostOrganizationCode
                        ' The gross amount is written with the opposite sign, so 800 becomes
                        ' "-800,00" and -800 becomes "800,00".
                        Line.Add(Decimal.Negate(v.BrtoAmount).ToString("n", nfi)) ' DebitAmount
                        Line.Add(String.Empty) ' CreditAmount
                        ' VAT code 0 writes "0". Any other code looks up the rate in Cache(Of Vat)
                        ' and formats it with no decimals, so a rate of 25 writes "25".
                        If v.VatCode = 0 Then ' Std Vat
                            Line.Add("0")
                        Else
                            Line.Add(Cache(Of Vat).GetID(v.VatCode).Percentage.ToString("0"))
                        End If
                        Line.Add(String.Empty) ' VatBaseAmount
                        Line.Add(String.Empty) ' VatAmount
                        Line.Add(String.Empty) ' VatIdNumber
                        Line.Add(String.Empty) ' DueDate
                        Line.Add(String.Empty) ' PaymentMethod
                        Line.Add(v.Account) ' AccountCode debit
                        Line.Add(String.Empty) ' ProjectPublicId
                        If v.AccountType = AccountTypeEnum.BaseAccount AndAlso v.Account >= 3000 Then ' CostOrganizationType, Sale in base accounts. Sales is for base accounts from 3000 and up
                            Line.Add("S")
                            Line.Add(If(v.VatCode = 0, "vat_34", "vat_1"))
                        Else
                            Line.Add(String.Empty)
                            Line.Add(String.Empty)
                        End If
                        sw.WriteLine(MakeCsv(Line, ";"c))

                        ' Any project, department or object rows follow directly after the posting
                        ' row they belong to.
                        For Each Dimension In MakeProcountorDimension(v)
                            sw.WriteLine(Dimension)
                        Next
                    End If
                Case Else
                    ' Customer lines in every other origin, except cash-paid invoices, produce an
                    ' "M" row plus a counter row on 1598. Both are buffered rather than written.
                    If (v.AccountType = AccountTypeEnum.Customer AndAlso v.VoucherType <> VoucherTypeEnum.InvoicePaidCash) Then
                        Line = New List(Of String)
                        Line.Add("M")
                        Line.Add(String.Empty) ' JournalCode 
                        Line.Add(If(v.KidCode, String.Empty)) ' DocumentNo = BankReferanse 
                        Line.Add(String.Empty) ' ContactCode
                        Line.Add(String.Empty) ' ContactName
                        Line.Add(String.Empty) ' ContactGroup
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            Line.Add(v.Customer.Name) 'CostOrganizationCode
                        Else
                            Line.Add(String.Empty) 'CostOrganizationCode
                        End If
                        Line.Add(String.Empty) 'CostOrganizationGroup
                        Line.Add(String.Empty) ' ProjectCode
                        Line.Add("t") 'OpeningBalanceRow
                        ' Unlike the invoice-journal branch, the credit-invoice flag is left empty
                        ' here and the exchange rate below is "0".
                        Line.Add(String.Empty) ' CreditInvoice
                        Line.Add(String.Empty) ' VoucherType
                        Line.Add(v.VoucherDate.ToString("dd.MM.yyyy")) ' VoucherDate
                        Line.Add(String.Empty) ' DocumnetNo
                        If v.DueDate.HasValue Then
                            Line.Add(v.DueDate.Value.ToString("dd.MM.yyyy")) ' DueDate
                        Else
                            Line.Add(String.Empty) ' DueDate
                        End If
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            Line.Add($"{v.Customer.MailingAddress.Replace("\", "/")}\{v.Customer.MailingZip.Replace("\", "/")}\{v.Customer.MailingCity.Replace("\", "/")}\{ObjectBase.IsNullOrEmpty(v.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") ' ContactAddress
                        Else
                            Line.Add(String.Empty) ' ContactAddress
                        End If
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            Line.Add($"{v.Customer.Name.Replace("\", "/")}\{v.Customer.MailingAddress.Replace("\", "/")}\{v.Customer.MailingZip.Replace("\", "/")}\{v.Customer.MailingCity.Replace("\", "/")}\{ObjectBase.IsNullOrEmpty(v.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") ' CostorganizationAddress
                        Else
                            Line.Add(String.Empty) ' CostorganizationAddress
                        End If
                        Line.Add(String.Empty) ' PaymentMethod
                        Line.Add(String.Empty) ' OurReference
                        Line.Add($"{v.VoucherNo} / {v.Description.Replace("/", "\")}") ' RowDescription
                        If Not v.Customer Is Nothing AndAlso v.Customer.ID > 0 Then
                            If String.IsNullOrEmpty(v.Customer.InvoiceEmail) Then
                                Line.Add(v.Customer.Email) ' InvoiceEmail
                            Else
                                Line.Add(v.Customer.InvoiceEmail) ' InvoiceEmail
                            End If
                        Else
                            Line.Add(String.Empty) ' InvoiceEmail
                        End If
                        Line.Add(String.Empty) ' InvoiceEmailSubject
                        Line.Add(String.Empty) ' CurrencyCode
                        Line.Add(v.BrtoAmount.ToString("n", nfi)) ' Value
                        Line.Add("0") ' ExchangeRate
                        Line.Add("6") 'ExclusiveVatFlag
                        Line.Add(String.Empty) ' SalesExclusiveVatFlag
                        Line.Add(String.Empty) ' BaseCurrencyAmount
                        Line.Add(String.Empty) ' VatRate
                        Line.Add(String.Empty) ' VatCode
                        Line.Add(String.Empty) ' VatIdNumber
                        Line.Add(v.Account) ' AccountCode debit
                        Line.Add(String.Empty) ' AccountContactCode
                        Line.Add(String.Empty) ' AccountContact
                        Line.Add(String.Empty) ' AccountProjectCode
                        Line.Add(String.Empty) ' AccountDate
                        Line.Add(String.Empty) ' AccountPaymentDue
                        Line.Add(String.Empty) ' AccountSettlementNumber
                        Line.Add(v.VoucherNo) ' AccountDocumentNumber
                        Line.Add(String.Empty) ' CopyRowDescriptionToAccountFlag
                        Line.Add(String.Empty) ' OurReference
                        Line.Add(String.Empty) ' TheirsReference
                        Line.Add(String.Empty) ' TheirsReference
                        Line.Add(String.Empty) ' BaseCurrencyAmount
                        Line.Add(String.Empty) ' PaymentBatchId
                        If v.AccountType = AccountTypeEnum.BaseAccount AndAlso v.Account >= 3000 Then ' CostOrganizationType, Sale in base accounts. Sales is for base accounts from 3000 and up
                            Line.Add("S")
                            Line.Add(If(v.VatCode = 0, "vat_34", "vat_1"))
                        Else
                            Line.Add(String.Empty)
                            Line.Add(String.Empty)
                        End If
                        ' Buffered, not written, so it appears after all regular rows in the file.
                        BrtoInvoices.Add(MakeCsv(Line, ";"c))
                        ' Counter row on account 1598 carrying the gross amount with its sign
                        ' kept, unlike the negated posting row in the invoice-journal branch.
                        Line = New List(Of String)
                        Line.Add(String.Empty) ' JournalCode 
                        Line.Add($"{v.VoucherNo} / {v.Description.Replace("/", "\")}") ' RowDescription
                        Line.Add(String.Empty) ' ContactCode
                        Line.Add(String.Empty) ' ContactName
                        Line.Add(String.Empty) ' CostOrganizationCode
                        Line.Add(v.BrtoAmount.ToString("n", nfi)) ' DebitAmount
                        Line.Add(String.Empty) ' CreditAmount
                        If v.VatCode = 0 Then ' Std Vat
                            Line.Add("0")
                        Else
                            Line.Add(Cache(Of Vat).GetID(v.VatCode).Percentage.ToString("0"))
                        End If
                        Line.Add(String.Empty) ' VatBaseAmount
                        Line.Add(String.Empty) ' VatAmount
                        Line.Add(String.Empty) ' VatIdNumber
                        Line.Add(String.Empty) ' DueDate
                        Line.Add(String.Empty) ' PaymentMethod
                        Line.Add("1598") ' AccountCode debit
                        Line.Add(String.Empty) ' ProjectPublicId
                        If v.AccountType = AccountTypeEnum.BaseAccount AndAlso v.Account >= 3000 Then ' CostOrganizationType, Sale in base accounts. Sales is for base accounts from 3000 and up
                            Line.Add("S")
                            Line.Add(If(v.VatCode = 0, "vat_34", "vat_1"))
                        Else
                            Line.Add(String.Empty)
                            Line.Add(String.Empty)
                        End If
                        BrtoInvoices.Add(MakeCsv(Line, ";"c))

                        ' Dimension rows are buffered right after their pair, so they stay
                        ' attached to it at the end of the file.
                        BrtoInvoices.AddRange(MakeProcountorDimension(v))

                        ' Rewrites the caller's voucher so that the rest of this iteration treats
                        ' it as a 1598 line. As a result, the header and posting row below post to
                        ' 1598 instead of the customer. Customer lines reaching the code below are
                        ' therefore only cash-paid invoices.
                        v.Account = 1598
                        v.AccountType = AccountTypeEnum.CashBankOther

                    End If
                    ' A header row is emitted only when the number differs from the previous
                    ' exported voucher. Because of the sort, the sequence 5, 5, 6 gives one header
                    ' before the first 5 and one before 6.
                    If _CurrentVoucherNo <> v.VoucherNo Then
                        _CurrentVoucherNo = v.VoucherNo
                        Line = New List(Of String)
                        Line.Add("N")
                        Line.Add("NOK") 'Valuta
                        Line.Add(String.Empty)
                        Line.Add(String.Empty)
                        Line.Add(String.Empty)
                        Line.Add(String.Empty)
                        ' The journal name depends only on whether the origin is the cash journal.
                        If v.VoucherOrigin = VoucherOriginEnum.CashJournal Then
                            Line.Add("Kassejournal")
                        Else
                            Line.Add("Webjournal")
                        End If
                        Line.Add(String.Empty) ' CurrencyCode
                        Line.Add(String.Empty) ' ExchangeRate
                        Line.Add("t") 'OpeningBalanceRow
                        Line.Add(String.Empty) ' CreditInvoice
                        Line.Add(String.Empty) ' VoucherType
                        Line.Add(v.VoucherDate.ToString("dd.MM.yyyy"))
                        sw.WriteLine(MakeCsv(Line, ";"c))
                    End If

                    ' DEBET lines and crdit 
                    Line = New List(Of String)
                    Line.Add(String.Empty) ' JournalCode 
                    ' Only cash-paid customer invoices still have the Customer type here, since
                    ' others were moved to 1598 above. Their customer account number is kept at
                    ' the end of the description.
                    If v.AccountType = AccountTypeEnum.Customer Then
                        Line.Add($"{v.VoucherNo} / {v.Description.Replace("/", "\")} / {v.Account}") ' RowDescription
                    Else
                        Line.Add($"{v.VoucherNo} / {v.Description.Replace("/", "\")}") ' RowDescription
                    End If
                    Line.Add(String.Empty) ' ContactCode
                    Line.Add(String.Empty) ' ContactName
                    Line.Add(String.Empty) ' CostOrganizationCode
                    Line.Add(v.BrtoAmount.ToString("n", nfi)) ' DebitAmount
                    Line.Add(String.Empty) ' CreditAmount
                    If v.VatCode = 0 Then ' Std Vat
                        Line.Add("0")
                    Else
                        Line.Add(Cache(Of Vat).GetID(v.VatCode).Percentage.ToString("0"))
                    End If
                    Line.Add(String.Empty) ' VatBaseAmount
                    Line.Add(String.Empty) ' VatAmount
                    Line.Add(String.Empty) ' VatIdNumber
                    Line.Add(String.Empty) ' DueDate
                    Line.Add(String.Empty) ' PaymentMethod
                    ' These cash-paid customer lines post to 1500, and the customer account
                    ' survives only in the description text.
                    If v.AccountType = AccountTypeEnum.Customer Then
                        Line.Add("1500") ' Kundefordringer
                    Else
                        Line.Add(v.Account) ' AccountCode debit
                    End If

                    Line.Add(String.Empty) ' ProjectPublicId
                    If v.AccountType = AccountTypeEnum.BaseAccount AndAlso v.Account >= 3000 Then ' CostOrganizationType, Sale in base accounts. Sales is for base accounts from 3000 and up
                        Line.Add("S")
                        Line.Add(If(v.VatCode = 0, "vat_34", "vat_1"))
                    Else
                        Line.Add(String.Empty)
                        Line.Add(String.Empty)
                    End If
                    sw.WriteLine(MakeCsv(Line, ";"c))

                    ' Dimension rows follow the posting row they describe.
                    For Each Dimension In MakeProcountorDimension(v)
                        sw.WriteLine(Dimension)
                    Next
            End Select
        Next
        If BrtoInvoices.Count > 0 Then
            ' Buffered customer pairs and their dimensions are appended after every regular row,
            ' in the order they were collected.
            For Each BrtoLine As String In BrtoInvoices
                sw.WriteLine(BrtoLine)
            Next
        End If
        ' Closing flushes the writer's buffer. Rows not yet flushed are not on disk before this
        ' call.
        sw.Close()
        Return FileName
    End Function

    ''' <summary>
    ''' Builds zero to three "DIMENSJON" rows, in a fixed order: project, then department, then
    ''' object. Each is included only when that number on the voucher is positive, so a voucher
    ''' without any gets an empty array. Each row holds an empty journal code, "DIMENSJON", "R", the
    ''' dimension label, the item name and the fixed value "100".
    ''' </summary>
    Private Shared Function MakeProcountorDimension(voucher As Voucher) As String()
        Dim list As New List(Of String)

        If voucher.Project > 0 Then
            Dim Line As New List(Of String)
            Line.Add(String.Empty) 'JournalCode
            Line.Add("DIMENSJON")
            Line.Add("R")
            Line.Add("Prosjekt")
            ' The name comes from a new Project instance given only the project number. The
            ' Department and AcObject rows below get their names the same way.
            Dim proj As New Project With {.ProjectNo = voucher.Project}
            Line.Add(proj.Name)
            Line.Add("100")
            list.Add(MakeCsv(Line, ";"c))
        End If

        If voucher.Department > 0 Then
            Dim Line As New List(Of String)
            Line.Add(String.Empty) 'JournalCode
            Line.Add("DIMENSJON")
            Line.Add("R")
            Line.Add("Avdeling")
            Dim Dept As New Department With {.DepartmentNo = voucher.Department}
            Line.Add(Dept.Name)
            Line.Add("100")
            list.Add(MakeCsv(Line, ";"c))
        End If

        If voucher.AcObject > 0 Then
            Dim Line As New List(Of String)
            Line.Add(String.Empty) 'JournalCode
            Line.Add("DIMENSJON")
            Line.Add("R")
            Line.Add("Objekt")
            Dim ob As New AcObject With {.AcObjectNo = voucher.AcObject}
            Line.Add(ob.Name)
            Line.Add("100")
            list.Add(MakeCsv(Line, ";"c))
        End If

        Return list.ToArray
    End Function

    ''' <summary>
    ''' Writes one row per voucher in the order given, without sorting, so the caller's list and
    ''' vouchers are not changed. Each row must follow the column order of the header written first.
    ''' </summary>
    Private Shared Function PowerOfficeGoToDisk(ByVal FileName As String,
                                                ByVal Vouchers As List(Of Voucher)) As String
        Dim s As New Setup
        FileName = Path.ChangeExtension(FileName, ".csv")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim nfi As New NumberFormatInfo
        nfi.NumberDecimalDigits = 2
        nfi.NumberDecimalSeparator = ","
        nfi.NumberGroupSeparator = String.Empty
        nfi.NegativeSign = "-"

        ' Section marker line, written before the column header.
        sw.WriteLine("[Vouchers]")

        ' The header names fix the column order. Each data row below appends its fields in exactly
        ' this sequence.
        Dim Head As New List(Of String)
        Head.Add("VoucherNo")
        Head.Add("DocumentDate")
        Head.Add("VoucherType")
        Head.Add("Account")
        Head.Add("VAT")
        Head.Add("Amount")
        Head.Add("Currency")
        Head.Add("CurrencyAmount")
        Head.Add("InvoiceNo")
        Head.Add("CID")
        Head.Add("DueDate")
        Head.Add("Description")
        Head.Add("CustomerNo")
        Head.Add("ContactName")
        Head.Add("ContactGroup")
        Head.Add("IsVatFree")
        Head.Add("Phone")
        Head.Add("Email")
        Head.Add("OrganizationNo")
        Head.Add("MailAddress1")
        Head.Add("MailAddress2")
        Head.Add("MailPostcode")
        Head.Add("MailCity")
        Head.Add("MailCountry")
        Head.Add("DeliveryAddress1")
        Head.Add("DeliveryPostcode")
        Head.Add("DeliveryCity")
        Head.Add("ProjectCode")
        Head.Add("ProjectName")
        Head.Add("ProjectStartDate")
        Head.Add("ProjectEndDate")
        Head.Add("ProjectStatus")
        Head.Add("DepartmentCode")
        Head.Add("DepartmentName")
        Head.Add("InvoiceDelivery")
        sw.WriteLine(MakeCsv(Head, ";"c))

        For Each v As Voucher In Vouchers
            If v.VatCode < 0 Then Continue For
            ' Unlike ProcountorToDisk, zero-amount customer lines are kept, so the customer
            ' details and invoice columns still reach the file.
            If (Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 AndAlso v.AccountType <> AccountTypeEnum.Customer) Then Continue For

            Dim Line As New List(Of String)

            Line.Add(v.VoucherNo)
            ' Day, month and four-digit year with no separators, the same format used for the due
            ' date and the project dates.
            Line.Add(v.VoucherDate.ToString("ddMMyyyy"))
            ' The voucher-type column comes only from the origin: cash journal writes 4, invoice
            ' journal writes 2, and every other origin writes 3.
            If v.VoucherOrigin = VoucherOriginEnum.CashJournal Then
                Line.Add(4)
            ElseIf v.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
                Line.Add(2)
            Else
                Line.Add(3)
            End If

            ' Customer lines leave the account column empty because their account number goes into
            ' the CustomerNo column further on.
            If v.AccountType = AccountTypeEnum.Customer Then
                Line.Add(String.Empty) ' Dette kan ikke være tomt
            Else
                Line.Add(v.Account)
            End If

            ' The VAT column is chosen in this order. Code 0 on a non-customer line uses
            ' FreeVatCode, or 5 when that is empty. Code 0 on a customer line writes 0. Any other
            ' code uses the VAT entry's ExternalVatCode when it is not empty. Failing that, the
            ' rate decides: 10 gives 32, 15 gives 31 and 25 gives 3.
            If v.VatCode = 0 Then
                If Not v.AccountType = AccountTypeEnum.Customer Then
                    If String.IsNullOrEmpty(v.FreeVatCode) Then
                        Line.Add(5) ' Momsfri inntekt
                    Else
                        Line.Add(v.FreeVatCode) ' Momsfri inntekt
                    End If
                Else
                    Line.Add(0)
                End If
            ElseIf Not Cache(Of Vat).GetID(v.VatCode).ExternalVatCode = String.Empty Then
                Line.Add(Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
            Else
                Select Case Cache(Of Vat).GetID(v.VatCode).Percentage
                    Case 6 To 12
                        Line.Add(32)
                    Case 13 To 18
                        Line.Add(31)
                    Case Else
                        Line.Add(3)
                End Select
            End If

            ' The gross amount keeps its sign in this export, with the same two-decimal comma
            ' format as before.
            Line.Add(v.BrtoAmount.ToString("n", nfi)) ' Value

            ' When no currency is found, both currency columns are left empty. Otherwise they hold
            ' the ISO code and the voucher's currency amount.
            Dim Curr As Currency = GetCurrency(v.Currency)
            If Curr Is Nothing Then
                Line.Add(String.Empty)
                Line.Add(String.Empty)
            Else
                Line.Add(Curr.ISO)
                Line.Add(v.CurrencyAmount.ToString("n", nfi))
            End If

            ' The invoice columns are filled only when a due date exists. The invoice number is
            ' the voucher number, and the CID is the KidCode, with Nothing turned into an empty
            ' field.
            If v.DueDate.HasValue Then
                Line.Add(v.VoucherNo)
                Line.Add(If(v.KidCode, String.Empty))
                Line.Add(v.DueDate.Value.ToString("ddMMyyyy"))
            Else
                Line.Add(String.Empty)
                Line.Add(String.Empty)
                Line.Add(String.Empty)
            End If

            Line.Add(v.Description)
            ' Customer lines always carry the account as the customer number. The contact details
            ' are added only when the loaded customer's CustomerNo matches that account.
            If v.AccountType = AccountTypeEnum.Customer Then
                Line.Add(v.Account)
                If Not v.Customer Is Nothing AndAlso v.Account = v.Customer.CustomerNo Then
                    With v.Customer
                        Line.Add(.Name)
                        Line.Add(.CustomerGroup.Name)
                        ' IsVatFree is the inverse of VatTax. The Boolean is converted to its text
                        ' form when it is added to the string list.
                        Line.Add(Not .VatTax)
                        Line.Add(.Telephone)
                        ' The invoice address is preferred, and the general e-mail is the
                        ' fallback, matching ProcountorToDisk.
                        If String.IsNullOrEmpty(.InvoiceEmail) Then
                            Line.Add(.Email)
                        Else
                            Line.Add(.InvoiceEmail)
                        End If
                        Line.Add(.CompanyNo)
                        Line.Add(.MailingAddress)
                        Line.Add(.MailingAddress2)
                        Line.Add(.MailingZip)
                        Line.Add(.MailingCity)
                        Line.Add(.MailingCountry.Alpha2)
                        Line.Add(.VisitingAddress)
                        Line.Add(.VisitingZip)
                        Line.Add(.VisitingCity)
                    End With
                Else
                    Line.Add(String.Empty) ' CustomerName
                    Line.Add(String.Empty) ' CustomerGroup
                    Line.Add(String.Empty) ' IsVatFree
                    Line.Add(String.Empty) ' Telephone
                    Line.Add(String.Empty) ' Email
                    Line.Add(String.Empty) ' OrganizationNo
                    Line.Add(String.Empty) ' MailAddress1
                    Line.Add(String.Empty) ' MailAddress2
                    Line.Add(String.Empty) ' MailPostcode
                    Line.Add(String.Empty) ' MailCity
                    Line.Add(String.Empty) ' MailCountry
                    Line.Add(String.Empty) ' DeliveryAddress
                    Line.Add(String.Empty) ' DeliveryPostcode
                    Line.Add(String.Empty) ' DeliveryCity
                End If
            Else
                ' Non-customer lines get fifteen empty fields: CustomerNo plus the fourteen
                ' contact columns.
                Line.Add(String.Empty)
                Line.Add(String.Empty) ' CustomerName
                Line.Add(String.Empty) ' CustomerGroup
                Line.Add(String.Empty) ' IsVatFree
                Line.Add(String.Empty) ' Telephone
                Line.Add(String.Empty) ' Email
                Line.Add(String.Empty) ' OrganizationNo
                Line.Add(String.Empty) ' MailAddress1
                Line.Add(String.Empty) ' MailAddress2
                Line.Add(String.Empty) ' MailPostcode
                Line.Add(String.Empty) ' MailCity
                Line.Add(String.Empty) ' MailCountry
                Line.Add(String.Empty) ' DeliveryAddress
                Line.Add(String.Empty) ' DeliveryPostcode
                Line.Add(String.Empty) ' DeliveryCity
            End If

            ' Project columns are the number, the name, the start date, the stop date (empty when
            ' StopDate is Nothing) and a status code. Aktiv writes 2, Passive writes 3, and any
            ' other status adds no field.
            If v.Project > 0 Then
                Line.Add(v.Project)
                Dim p As New Project With {.ProjectNo = v.Project}
                Line.Add(p.Name)
                Line.Add(p.StartDate.ToString("ddMMyyyy"))
                Line.Add(If(p.StopDate Is Nothing, String.Empty, p.StopDate.Value.ToString("ddMMyyyy")))
                Select Case p.Status
                    Case ActivePassivEnum.Aktiv
                        Line.Add(2) ' StartDate Blank = NotStarted
                    Case ActivePassivEnum.Passive
                        Line.Add(3)
                    Case Else
                End Select
            Else
                Line.Add(String.Empty) ' Prosjektkode
                Line.Add(String.Empty)
                Line.Add(String.Empty)
                Line.Add(String.Empty)
                Line.Add(String.Empty)
            End If
            ' Department number and name, or two empty fields when the voucher has no department.
            If v.Department > 0 Then
                Line.Add(v.Department)
                Dim d As New Department With {.DepartmentNo = v.Department}
                Line.Add(d.Name)
            Else
                Line.Add(String.Empty) ' Avdelingskode
                Line.Add(String.Empty) ' Avdeling
            End If
            ' The delivery column is added only for unpaid invoices whose customer matches the
            ' account. EHF customers get 3, customers with an InvoiceEmail get 1, and the rest get
            ' 2. The general Email is not checked here.
            If v.VoucherType = VoucherTypeEnum.InvoiceNotPaid AndAlso Not v.Customer Is Nothing AndAlso v.Account = v.Customer.CustomerNo Then
                With v.Customer
                    If .EHFInvoice Then
                        Line.Add(3) ' E-handel
                    Else
                        If String.IsNullOrEmpty(.InvoiceEmail) Then
                            Line.Add(2) ' Papir
                        Else
                            Line.Add(1) ' E-post
                        End If
                    End If
                End With
            End If
            ' Each row is joined with semicolons and written as soon as it is built.
            sw.WriteLine(MakeCsv(Line, ";"c))
        Next

        ' Closing flushes the writer, and the adjusted .csv path is returned to the caller.
        sw.Close()
        Return FileName
    End Function

End Class
