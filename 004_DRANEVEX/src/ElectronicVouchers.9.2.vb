' Turns a list of voucher lines into accounting exports, either by posting them to the eAccounting
' service through the VismaEAccounting client or by writing them to files in three different
' layouts. Every export skips voucher lines with a negative VAT code or an amount that rounds to
' zero at two decimals. The eAccounting and MatrixToDisk paths group consecutive lines that share
' a VoucherNo into one voucher. The file exports also write each customer once, keyed by
' CustomerNo. Each method returns the file name or names it produced.
Imports PELLANOR
Imports System.ComponentModel
Imports System.IO
Imports System.Text

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Works in two passes, so no voucher is posted unless the whole batch passes the checks. The
    ''' first pass connects, loads VAT codes and accounts, updates customers and checks accounts,
    ''' customers and fiscal years, throwing WarningException on the first problem. The second pass
    ''' builds one voucher per run of equal VoucherNo, posts it and then posts its customer ledger
    ''' items. A failure in the second pass can leave earlier vouchers already posted. The marker
    ''' file is written only after every post has succeeded.
    ''' </summary>
    Private Shared Function SendToVismaEAccounting(FileName As String, vouchers As List(Of Voucher), RefreshToken As String, JournalNo As Integer) As String
        Dim pSetup As New Setup
        ' The grouping loop below only merges lines that are adjacent, so it relies on this sort.
        ' The sort uses Voucher's own ordering and reorders the caller's list in place.
        vouchers.Sort()
        Dim eAccounting As New VismaEAccounting
        ' Connect returns Nothing on failure, and the error text then comes from LastError. An
        ' empty string is accepted without saving anything, and any other value is saved as the
        ' journal username.
        Dim username As String = eAccounting.Connect(RefreshToken)
        If username Is Nothing Then
            Throw New WarningException("Kunne ikke koble til Visma EAccounting (" & eAccounting.LastError & ")")
        ElseIf username <> String.Empty Then
            Setup.UpdateAccountingJournalUsername(username)
        End If
        If Not eAccounting.RefreshVatCodes() Then Throw New WarningException("Henting av mva koder feilet (" & eAccounting.LastError & ")")
        If Not eAccounting.RefreshAccounts() Then Throw New WarningException("Henting av kontoer feilet (" & eAccounting.LastError & ")")
        For Each pVoucher In vouchers
            ' Same skip rule as the posting loop. The amount is rounded with
            ' MidpointRounding.AwayFromZero, so 0.004 becomes 0.00 and is skipped, while 0.005
            ' becomes 0.01 and is kept.
            If pVoucher.VatCode < 0 OrElse Math.Round(pVoucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            If pVoucher.Customer IsNot Nothing AndAlso pVoucher.Customer.ID > 0 Then
                If Not eAccounting.UpdateCustomer(pVoucher.Customer) Then Throw New WarningException("Kunne ikke oppdatere kunde (" & eAccounting.LastError & ")")
            End If
            ' Customer-type lines are not checked as ledger accounts. Instead the customer must
            ' already resolve to an id, because those lines are later posted to account 1500
            ' together with a customer ledger item.
            If pVoucher.AccountType <> AccountTypeEnum.Customer Then
                If Not eAccounting.AccountExists(pVoucher.Account) Then Throw New WarningException("Mangler konto " & pVoucher.Account & " i Visma eAccounting")
            Else
                ' A blank id stops the batch before any voucher is posted.
                If String.IsNullOrWhiteSpace(eAccounting.GetCustomerId(pVoucher.Account)) Then
                    Throw New WarningException("Mangler kunde " & pVoucher.Account & " i Visma eAccounting, og den mangler også i Galderel slik at vi ikke får opprettet den heller.")
                End If
            End If
            If Not eAccounting.FiscalYearExists(pVoucher.VoucherDate) Then Throw New WarningException(String.Format("Regnskapsår for dato {0} eksisterer ikke i Visma eAccounting", pVoucher.VoucherDate))
            ' The return values are not used here; the same lookups run again when the rows are
            ' built in the second pass.
            If pVoucher.Project > 0 Then eAccounting.GetProjectId(pVoucher.Project)
            If pVoucher.Department > 0 Then eAccounting.GetCostCenterItem(1, pVoucher.Department)
            If pVoucher.AcObject > 0 Then eAccounting.GetCostCenterItem(2, pVoucher.AcObject)
        Next
        ' -1 means no voucher is open yet, so the first kept line always starts a new voucher.
        Dim PreviousVoucherNo As Integer = -1
        Dim pVoucherApi As VismaEAccounting.VoucherApi = Nothing
        Dim pVoucherRows As New List(Of VismaEAccounting.VoucherRowApi)
        Dim pCustomerLedgerItems As New List(Of VismaEAccounting.CustomerLedgerItemApi)
        For Each pVoucher In vouchers
            If pVoucher.VatCode < 0 OrElse Math.Round(pVoucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            ' A change of VoucherNo closes the open voucher: its rows are attached and it is
            ' posted, then each pending ledger item takes that voucher's Id and is posted. Ledger
            ' items are therefore always sent after their voucher. Example: lines numbered 7, 7, 8
            ' post voucher 7 with two rows when the 8 arrives.
            If pVoucher.VoucherNo <> PreviousVoucherNo Then
                If pVoucherApi IsNot Nothing Then
                    pVoucherApi.Rows = pVoucherRows.ToArray
                    If Not eAccounting.PostVoucher(pVoucherApi) Then
                        Throw New WarningException(eAccounting.LastError)
                    End If
                    If pCustomerLedgerItems.Count > 0 Then
                        For Each pCustomerLedgerItem In pCustomerLedgerItems
                            pCustomerLedgerItem.VoucherId = pVoucherApi.Id
                            If Not eAccounting.PostCustomerLedgerItem(pCustomerLedgerItem) Then
                                Throw New WarningException(eAccounting.LastError)
                            End If
                        Next
                    End If
                End If
                pVoucherApi = New VismaEAccounting.VoucherApi
                ' Dates are sent as yyyy-MM-dd strings, the same form used for the ledger item
                ' dates below.
                pVoucherApi.VoucherDate = pVoucher.VoucherDate.ToString("yyyy-MM-dd")
                ' Origins other than the three listed leave VoucherText unset.
                Select Case pVoucher.VoucherOrigin
                    Case VoucherOriginEnum.CashJournal
                        pVoucherApi.VoucherText = "Kassejournal " & JournalNo & " (B" & pVoucher.VoucherNo & ")"
                    Case VoucherOriginEnum.InvoiceJournal
                        pVoucherApi.VoucherText = "Fakturajournal " & JournalNo & " (B" & pVoucher.VoucherNo & ")"
                    Case VoucherOriginEnum.WebJournal
                        pVoucherApi.VoucherText = "Webjournal " & JournalNo & " (B" & pVoucher.VoucherNo & ")"
                End Select
                ' Fresh lists are created for each voucher, because the previous lists belong to
                ' the voucher just posted.
                pVoucherRows = New List(Of VismaEAccounting.VoucherRowApi)
                pCustomerLedgerItems = New List(Of VismaEAccounting.CustomerLedgerItemApi)
                PreviousVoucherNo = pVoucher.VoucherNo
            End If
            ' Customer lines are booked to account 1500. They also produce a ledger item carrying
            ' the customer id, due date and amounts, which is linked to the voucher once that
            ' voucher is posted.
            If pVoucher.AccountType = AccountTypeEnum.Customer Then
                Dim pVoucherRow As New VismaEAccounting.VoucherRowApi
                pVoucherRow.AccountNumber = 1500
                pVoucherRow.TransactionText = Left(pVoucher.Description, 50)
                ' The side is chosen by the sign of BrtoAmount, but the value comes from
                ' AccountingBrtoAmount rounded to two decimals and keeps its own sign. For
                ' example, BrtoAmount -200 with AccountingBrtoAmount -200.005 gives CreditAmount
                ' -200.01.
                If pVoucher.BrtoAmount < 0 Then
                    pVoucherRow.CreditAmount = Math.Round(pVoucher.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
                Else
                    pVoucherRow.DebitAmount = Math.Round(pVoucher.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
                End If
                pVoucherRow.VatCodeId = eAccounting.GetVatCode(pVoucher.VatCode, pVoucher.FreeVatCode)
                If pVoucher.Project > 0 Then pVoucherRow.ProjectId = eAccounting.GetProjectId(pVoucher.Project)
                If pVoucher.Department > 0 Then pVoucherRow.CostCenterItemId1 = eAccounting.GetCostCenterItem(1, pVoucher.Department)
                If pVoucher.AcObject > 0 Then pVoucherRow.CostCenterItemId2 = eAccounting.GetCostCenterItem(2, pVoucher.AcObject)
                pVoucherRows.Add(pVoucherRow)

                Dim pCustomerLedgerItem As New VismaEAccounting.CustomerLedgerItemApi
                pCustomerLedgerItem.CurrencyCode = "NOK"
                pCustomerLedgerItem.CurrencyRate = Nothing
                pCustomerLedgerItem.CurrencyRateUnit = Nothing
                pCustomerLedgerItem.CustomerId = eAccounting.GetCustomerId(pVoucher.Account)
                ' A missing due date falls back to today's date.
                pCustomerLedgerItem.DueDate = pVoucher.DueDate.GetValueOrDefault(Today).ToString("yyyy-MM-dd")
                pCustomerLedgerItem.InvoiceDate = pVoucher.VoucherDate.ToString("yyyy-MM-dd")
                pCustomerLedgerItem.InvoiceNumber = pVoucher.VoucherNo
                ' The credit flag follows Amount, while the totals below use BrtoAmount rounded to
                ' two decimals; VatAmount is passed unrounded.
                pCustomerLedgerItem.IsCreditInvoice = (pVoucher.Amount < 0)
                pCustomerLedgerItem.RemainingAmountInvoiceCurrency = Math.Round(pVoucher.BrtoAmount, 2, MidpointRounding.AwayFromZero)
                pCustomerLedgerItem.RoundingsAmountInvoiceCurrency = 0.0D
                pCustomerLedgerItem.TotalAmountInvoiceCurrency = Math.Round(pVoucher.BrtoAmount, 2, MidpointRounding.AwayFromZero)
                pCustomerLedgerItem.VATAmountInvoiceCurrency = pVoucher.VatAmount
                pCustomerLedgerItems.Add(pCustomerLedgerItem)
            Else
                ' Other lines post to their own account number with the same debit/credit, VAT and
                ' dimension handling as customer lines, but produce no ledger item.
                Dim pVoucherRow As New VismaEAccounting.VoucherRowApi
                pVoucherRow.AccountNumber = pVoucher.Account
                pVoucherRow.TransactionText = Left(pVoucher.Description, 50)
                If pVoucher.BrtoAmount < 0 Then
                    pVoucherRow.CreditAmount = Math.Round(pVoucher.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
                Else
                    pVoucherRow.DebitAmount = Math.Round(pVoucher.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
                End If
                pVoucherRow.VatCodeId = eAccounting.GetVatCode(pVoucher.VatCode, pVoucher.FreeVatCode)
                If pVoucher.Project > 0 Then pVoucherRow.ProjectId = eAccounting.GetProjectId(pVoucher.Project)
                If pVoucher.Department > 0 Then pVoucherRow.CostCenterItemId1 = eAccounting.GetCostCenterItem(1, pVoucher.Department)
                If pVoucher.AcObject > 0 Then pVoucherRow.CostCenterItemId2 = eAccounting.GetCostCenterItem(2, pVoucher.AcObject)
                pVoucherRows.Add(pVoucherRow)
            End If
        Next
        ' Posts the last open voucher, which the loop never closes itself. If every line was
        ' skipped, nothing is posted but the marker file is still written.
        If pVoucherApi IsNot Nothing Then
            pVoucherApi.Rows = pVoucherRows.ToArray
            If Not eAccounting.PostVoucher(pVoucherApi) Then
                Throw New WarningException(eAccounting.LastError)
            End If
            If pCustomerLedgerItems.Count > 0 Then
                For Each pCustomerLedgerItem In pCustomerLedgerItems
                    pCustomerLedgerItem.VoucherId = pVoucherApi.Id
                    If Not eAccounting.PostCustomerLedgerItem(pCustomerLedgerItem) Then
                        Throw New WarningException(eAccounting.LastError)
                    End If
                Next
            End If
        End If

        ' The file only records that the batch was sent; it is written in code page 1252, and its
        ' name is returned just as the file exports return theirs.
        Dim pFile As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        pFile.WriteLine("Bunt fra GaldeRel er sendt til eAccounting")
        pFile.Close()
        Return FileName
    End Function

    ''' <summary>
    ''' Writes two fixed-width files with fixed names in the directory of FileName: KUNDOPPR.DAT for
    ''' customers and REGNPOS.DAT for voucher lines. FileName itself is not written. Each field is
    ''' padded and then cut to its width, so longer values lose their rightmost characters; for
    ''' example, voucher number 12345678 in a 7-wide field becomes 1234567.
    ''' </summary>
    Private Shared Function VismaContractingToDisk(FileName As String, Vouchers As List(Of Voucher)) As List(Of String)
        Dim pSetup As New Setup
        Dim CustomerFileName As String = Path.Combine(Path.GetDirectoryName(FileName), "KUNDOPPR.DAT")
        Dim VoucherFileName As String = Path.Combine(Path.GetDirectoryName(FileName), "REGNPOS.DAT")

        Dim pVoucherFile As New StreamWriter(VoucherFileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim pCustomerFile As New StreamWriter(CustomerFileName, False, System.Text.Encoding.GetEncoding(1252))

        ' Customer numbers already written are kept here, so each customer appears once even when
        ' many lines refer to it.
        Dim pCustomers As New List(Of Integer)
        For Each pVoucher In Vouchers
            If pVoucher.VatCode < 0 OrElse Math.Round(pVoucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            If pVoucher.Customer IsNot Nothing AndAlso Not pCustomers.Contains(pVoucher.Customer.CustomerNo) Then
                pCustomers.Add(pVoucher.Customer.CustomerNo)
                ' Each customer record is 178 characters: number 5, name 40, address 40, zip 7,
                ' city 25, contact 20, two phone fields of 10 each, 10 blanks, the first 6
                ' characters of the name, then "00" and "000".
                pCustomerFile.Write(pVoucher.Customer.CustomerNo.ToString.PadLeft(5).Substring(0, 5))
                pCustomerFile.Write(pVoucher.Customer.Name.PadRight(40).Substring(0, 40))
                pCustomerFile.Write(pVoucher.Customer.MailingAddress.PadRight(40).Substring(0, 40))
                pCustomerFile.Write(pVoucher.Customer.MailingZip.PadRight(7).Substring(0, 7))
                pCustomerFile.Write(pVoucher.Customer.MailingCity.PadRight(25).Substring(0, 25))
                pCustomerFile.Write(pVoucher.Customer.Contact.PadRight(20).Substring(0, 20))
                pCustomerFile.Write(pVoucher.Customer.Telephone.PadRight(10).Substring(0, 10))
                pCustomerFile.Write(pVoucher.Customer.Phone.PadRight(10).Substring(0, 10))
                pCustomerFile.Write(Space(10))
                pCustomerFile.Write(pVoucher.Customer.Name.PadRight(6).Substring(0, 6))
                pCustomerFile.Write("00")
                pCustomerFile.WriteLine("000")
            End If

            ' The first character encodes the line kind. "1" marks a customer line with a negative
            ' amount and is followed by 7 blanks. "0" marks other customer lines and is followed
            ' by the voucher number. "3" marks non-customer lines and is followed by the invoice
            ' number, or by blanks when that number is 0 or less.
            If pVoucher.AccountType = AccountTypeEnum.Customer Then
                If pVoucher.Amount < 0 Then
                    pVoucherFile.Write("1")
                    pVoucherFile.Write(Space(7))
                Else
                    pVoucherFile.Write("0")
                    pVoucherFile.Write(pVoucher.VoucherNo.ToString.PadLeft(7).Substring(0, 7))
                End If
            Else
                pVoucherFile.Write("3")
                If pVoucher.InvoiceNo > 0 Then
                    pVoucherFile.Write(pVoucher.InvoiceNo.ToString.PadLeft(7).Substring(0, 7))
                Else
                    pVoucherFile.Write(Space(7))
                End If
            End If
            ' The rest of the 89-character record holds: voucher number 7, date as ddMMyyyy, year
            ' 4, month 2, due date 8 or blanks, account 5, department 3, a fixed "1", then "0" for
            ' customer lines or "1" for other lines.
            pVoucherFile.Write(pVoucher.VoucherNo.ToString.PadLeft(7).Substring(0, 7))
            pVoucherFile.Write(pVoucher.VoucherDate.ToString("ddMMyyyy"))
            pVoucherFile.Write(pVoucher.VoucherDate.ToString("yyyy"))
            pVoucherFile.Write(pVoucher.VoucherDate.ToString("MM"))
            If pVoucher.DueDate.HasValue Then
                pVoucherFile.Write(pVoucher.DueDate.Value.ToString("ddMMyyyy"))
            Else
                pVoucherFile.Write(Space(8))
            End If
            pVoucherFile.Write(pVoucher.Account.ToString.PadLeft(5).Substring(0, 5))
            pVoucherFile.Write(pVoucher.Department.ToString.PadLeft(3).Substring(0, 3))
            pVoucherFile.Write("1")
            If pVoucher.AccountType = AccountTypeEnum.Customer Then
                pVoucherFile.Write("0")
            Else
                pVoucherFile.Write("1")
            End If
            ' The amount is written in hundredths with a trailing sign from the "0+;0-" format,
            ' right-aligned in 12 characters. For example, -123.45 gives "12345-" and 123.45 gives
            ' "12345+"; fractions of a hundredth are rounded by the "0" digit.
            pVoucherFile.Write((pVoucher.BrtoAmount * 100).ToString("0+;0-").PadLeft(12).Substring(0, 12))
            pVoucherFile.WriteLine(pVoucher.Description.PadRight(30).Substring(0, 30))
        Next

        pVoucherFile.Close()
        pCustomerFile.Close()

        ' The customer file is always created on disk but is only returned when at least one
        ' customer was written. The voucher file is always returned, and comes last.
        Dim pFiles As New List(Of String)
        If pCustomers.Count > 0 Then
            pFiles.Add(CustomerFileName)
        End If
        pFiles.Add(VoucherFileName)
        Return pFiles
    End Function

    ''' <summary>
    ''' Writes one semicolon-separated file with the .mbx extension. It starts with a "1000" record
    ''' per distinct customer, then for each voucher writes a "100" header, its "110" lines and a
    ''' "199" end record.
    ''' </summary>
    Private Shared Function MatrixToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        FileName = Path.ChangeExtension(FileName, ".mbx")

        Dim pFile As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' A fixed number format keeps amounts independent of the current culture: two decimals, a
        ' point separator and no grouping. So 1234.5 prints as 1234.50 and -1234.5 as -1234.50.
        Dim pFormat As New Globalization.NumberFormatInfo
        pFormat.NumberDecimalDigits = 2
        pFormat.NumberDecimalSeparator = "."
        pFormat.NumberGroupSeparator = String.Empty
        pFormat.NegativeSign = "-"

        RefreshCurrencies()

        ' Unlike the voucher loop below, this loop does not apply the skip rule, so customers of
        ' skipped lines are still written.
        Dim pCustomers As New List(Of Integer)
        For Each pVoucher In Vouchers
            If pVoucher.Customer IsNot Nothing AndAlso Not pCustomers.Contains(pVoucher.Customer.CustomerNo) Then
                pCustomers.Add(pVoucher.Customer.CustomerNo)
                pFile.Write("1000")
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.CustomerNo)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.Name)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.MailingAddress)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.MailingAddress2)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.MailingZip)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.MailingCity)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.Telephone)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.Telefax)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.Email)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.CompanyNo)
                pFile.Write(";")
                pFile.Write(pVoucher.Customer.Phone)
                pFile.Write(";")
                pFile.Write(";")
                pFile.Write(";")
                pFile.WriteLine()
            End If
        Next
        ' Starts at 0, which means no voucher is open. A new header is written whenever VoucherNo
        ' changes, and the previous voucher is first closed with "199".
        Dim CurrentVoucherId As Integer
        For Each pVoucher In Vouchers
            If pVoucher.VatCode < 0 OrElse Math.Round(pVoucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            If CurrentVoucherId <> pVoucher.VoucherNo Then

                If CurrentVoucherId <> 0 Then
                    pFile.Write("199")
                    pFile.Write(";")
                    pFile.WriteLine("Slutt på bilag")
                End If

                pFile.Write("100")
                pFile.Write(";")
                ' The header date has six digits: day, month and two-digit year.
                pFile.Write(pVoucher.VoucherDate.ToString("ddMMyy"))
                pFile.Write(";")
                Select Case pVoucher.VoucherOrigin
                    Case VoucherOriginEnum.CashJournal
                        pFile.WriteLine("Dagsoppgjør (" & pVoucher.VoucherNo & ")")
                    Case VoucherOriginEnum.InvoiceJournal
                        pFile.WriteLine("Faktura (" & pVoucher.VoucherNo & ")")
                    Case VoucherOriginEnum.WebJournal
                        pFile.WriteLine("Webshopbetaling (" & pVoucher.VoucherNo & ")")
                    Case Else
                        pFile.WriteLine("Bilag fra GaldeRel (" & pVoucher.VoucherNo & ")")
                End Select
                CurrentVoucherId = pVoucher.VoucherNo
            End If

            ' Both line kinds put three fields before the amount. A customer line gives
            ' "110;1500;2;10001;" and a ledger line for account 3000 in department 2 gives
            ' "110;3000;2;;", with the third field left empty.
            pFile.Write("110")
            pFile.Write(";")
            If pVoucher.AccountType = AccountTypeEnum.Customer Then
                pFile.Write(1500)       ' Kundegruppe
                pFile.Write(";")
                If pVoucher.Department <> 0 Then pFile.Write(pVoucher.Department)   ' Avdeling
                pFile.Write(";")
                pFile.Write(pVoucher.Account)       ' Kunde-/leverandørnr
            Else
                pFile.Write(pVoucher.Account)       ' Kontonr
                pFile.Write(";")
                If pVoucher.Department <> 0 Then pFile.Write(pVoucher.Department)   ' Avdeling
                pFile.Write(";")
            End If
            pFile.Write(";") ' Prosjektnr
            pFile.Write(pVoucher.BrtoAmount.ToString("n", pFormat))
            pFile.Write(";")
            ' In the VAT column, code 0 writes the free VAT code, or "0" when that is empty. Other
            ' codes use the cached Vat's ExternalVatCode when it is set. Otherwise its Percentage
            ' picks "13" for -5, "33" for -4 and "3" for anything else.
            If pVoucher.VatCode = 0 Then
                If pVoucher.FreeVatCode <> String.Empty Then pFile.Write(pVoucher.FreeVatCode) Else pFile.Write("0")
            ElseIf (Cache(Of Vat).GetID(pVoucher.VatCode).ExternalVatCode <> String.Empty) Then
                pFile.Write(Cache(Of Vat).GetID(pVoucher.VatCode).ExternalVatCode)
            Else
                Select Case Cache(Of Vat).GetID(pVoucher.VatCode).Percentage
                    Case Is = -5D ' 25%
                        pFile.Write("13")
                    Case Is = -4D '15%
                        pFile.Write("33")
                    Case Else
                        pFile.Write("3")
                End Select
            End If
            pFile.Write(";")
            ' The remaining columns hold the invoice number when positive, the voucher number only
            ' on customer lines, the description, and the project when nonzero.
            If pVoucher.InvoiceNo > 0 Then pFile.Write(pVoucher.InvoiceNo)
            pFile.Write(";")
            If pVoucher.AccountType = AccountTypeEnum.Customer Then pFile.Write(pVoucher.VoucherNo)
            pFile.Write(";")
            pFile.Write(pVoucher.Description)
            pFile.Write(";")
            If pVoucher.Project <> 0 Then pFile.Write(pVoucher.Project)
            pFile.WriteLine()

        Next

        ' Closes the last voucher, which the loop leaves open; nothing is written here when no
        ' line was kept.
        If CurrentVoucherId <> 0 Then
            pFile.Write("199")
            pFile.Write(";")
            pFile.Write("Slutt på bilag")
        End If

        pFile.Close()

        Return FileName
    End Function

    ''' <summary>
    ''' Writes comma-separated voucher lines to FileName and distinct customers to a second file
    ''' next to it. It returns the customer file (only when customers were written) followed by
    ''' FileName. Path.ChangeExtension replaces the extension and adds a period, so "batch.csv"
    ''' gives "batch.-Customers.csv".
    ''' </summary>
    Private Shared Function Sage50ToDisk(FileName As String, Vouchers As List(Of Voucher)) As List(Of String)
        Dim pSetup As New Setup
        Dim CustomerFileName As String = Path.ChangeExtension(FileName, "-Customers.csv")
        Dim pFile As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim pCustomerFile As New StreamWriter(CustomerFileName, False, System.Text.Encoding.GetEncoding(1252))

        Dim pCustomers As New List(Of Integer)

        Dim pFormat As New Globalization.NumberFormatInfo
        pFormat.NumberDecimalDigits = 2
        pFormat.NumberDecimalSeparator = "."
        pFormat.NumberGroupSeparator = String.Empty
        pFormat.NegativeSign = "-"

        For Each pVoucher In Vouchers
            If pVoucher.VatCode < 0 OrElse Math.Round(pVoucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            If pVoucher.Customer IsNot Nothing AndAlso Not pCustomers.Contains(pVoucher.Customer.CustomerNo) Then
                pCustomers.Add(pVoucher.Customer.CustomerNo)
                ' Each customer gets fifteen fields. Zip and city are joined by a space into one
                ' field, and positions 5 and 11 to 14 are blank. MakeFields receives the separator
                ' as its first argument.
                pCustomerFile.WriteLine(MakeFields(","c, _
                                                    pVoucher.Customer.CustomerNo, _
                                                    pVoucher.Customer.Name, _
                                                    pVoucher.Customer.MailingAddress, _
                                                    pVoucher.Customer.MailingAddress2, _
                                                    String.Empty, _
                                                    pVoucher.Customer.MailingZip & " " & pVoucher.Customer.MailingCity, _
                                                    pVoucher.Customer.MailingCountry.Name, _
                                                    pVoucher.Customer.Contact, _
                                                    pVoucher.Customer.Telephone, _
                                                    pVoucher.Customer.Telefax, _
                                                    String.Empty, _
                                                    String.Empty, _
                                                    String.Empty, _
                                                    String.Empty, _
                                                    pVoucher.Customer.CompanyNo))

            End If

            ' The type code combines line kind and the sign of Amount: SI or SC for customer lines
            ' with positive or negative amounts, and JD or JC for other lines.
            If pVoucher.AccountType = AccountTypeEnum.Customer Then
                If pVoucher.Amount < 0 Then
                    pFile.Write("SC")
                Else
                    pFile.Write("SI")
                End If
            Else
                If pVoucher.Amount < 0 Then
                    pFile.Write("JC")
                Else
                    pFile.Write("JD")
                End If
            End If

            pFile.Write(",")
            pFile.Write(pVoucher.Account)
            pFile.Write(",")
            pFile.Write("") ' Systemnr
            pFile.Write(",")
            pFile.Write("") ' Systemtype
            pFile.Write(",")
            pFile.Write(pVoucher.VoucherDate.ToString("dd/MM/yyyy"))
            pFile.Write(",")
            ' The reference column holds the voucher number only for customer lines.
            If pVoucher.AccountType = AccountTypeEnum.Customer Then
                pFile.Write(pVoucher.VoucherNo)
            End If
            pFile.Write(",")
            pFile.Write(pVoucher.Description)
            pFile.Write(",")
            ' Uses AccountingAmount with the fixed format above, so -99.5 prints as -99.50.
            pFile.Write(pVoucher.AccountingAmount.ToString("n", pFormat))
            pFile.Write(",")
            ' In the VAT column, positive codes use the cached Vat's ExternalVatCode, cut or
            ' padded to two characters, or "T1" when it is empty. Code 0 uses the free VAT code
            ' the same way, or "T0" when that is empty.
            If pVoucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(pVoucher.VatCode).ExternalVatCode <> String.Empty Then
                    pFile.Write(Cache(Of Vat).GetID(pVoucher.VatCode).ExternalVatCode.PadRight(2).Substring(0, 2))
                Else
                    pFile.Write("T1")
                End If
            Else
                If pVoucher.FreeVatCode <> String.Empty Then
                    pFile.Write(pVoucher.FreeVatCode.PadRight(2).Substring(0, 2))
                Else
                    pFile.Write("T0")
                End If
            End If
            pFile.Write(",")
            pFile.Write(pVoucher.AccoutingVatAmount)
            pFile.Write(",")
            ' The exchange rate column is filled only when the currency is set and GetCurrency
            ' knows it. The rate is Amount divided by CurrencyAmount, so 1050 and 100 give 10.50;
            ' otherwise the column stays empty.
            If Not String.IsNullOrEmpty(pVoucher.Currency) AndAlso GetCurrency(pVoucher.Currency) IsNot Nothing Then
                pFile.Write((pVoucher.Amount / pVoucher.CurrencyAmount).ToString("n", pFormat))
            End If
            pFile.Write(",")
            pFile.Write("") ' Budsjettnr
            pFile.Write(",")
            pFile.Write("GaldeRel") ' Kilde
            pFile.WriteLine()
        Next

        pFile.Close()
        pCustomerFile.Close()

        Dim pFiles As New List(Of String)
        If pCustomers.Count > 0 Then
            pFiles.Add(CustomerFileName)
        End If
        pFiles.Add(FileName)

        Return pFiles
    End Function
End Class
