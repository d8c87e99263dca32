' Sends a journal's voucher lines to one of two external accounting APIs. The PowerOfficeGo path
' first fetches accounts, departments and projects. It then groups consecutive lines with the same
' voucher number into cash-journal or outgoing-invoice vouchers and checks every line against
' those lists before posting anything. If a later post fails, it tries to reverse the vouchers
' already posted. The AltalioApi path builds one bundle holding a copy of every line plus the
' distinct customers, projects, departments, objects and currencies they use, signs the request
' and posts it, turning any failure into a WarningException.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports DRANEVEX.no.galderel.galderellicence
Imports System.Math
Imports System.Security.Cryptography
Imports PELLANOR

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Requires at least one voucher, because the branch is chosen from vouchers(0) alone. Lines of
    ''' one voucher must be adjacent, since a new voucher opens whenever the number differs from the
    ''' previous kept line. For example, numbers 1, 1, 2, 1 produce three vouchers, not two. Each
    ''' validation problem stops the whole call with a WarningException before any posting. No
    ''' Return statement is reached, so the result is Nothing.
    ''' </summary>
    Private Shared Function SendToPowerOfficeGoApi(vouchers As List(Of Voucher), JournalNo As Integer, clientKey As String) As String
        ' Connect must run before the fetch calls below, since every lookup and post goes through
        ' this client.
        Dim poApi As New PowerOfficeGo
        poApi.Connect(clientKey)

        ' Accepted only for accounts whose VAT code is not locked. The comparison is plain string
        ' equality, so the resolved code must match one of these texts exactly.
        Dim allowedVatCodes = New List(Of String) From {
            "0", "3", "5", "6", "7", "31", "32", "33", "51", "52"
        }
        'Hentes på nytt hver gang for å forsøke å følge med i C1
        Dim allAccounts As New Dictionary(Of String, PowerOfficeGo.GeneralLedgerAccount)
        ' Keyed by account code for the TryGetValue checks later on. Dictionary.Add throws
        ' ArgumentException if the API returns the same code twice.
        For Each acct In poApi.GetGeneralLedgerAccounts
            allAccounts.Add(acct.Code, acct)
        Next

        'Hentes på nytt hver gang for å forsøke å følge med i C1
        Dim allDepartments As New HashSet(Of String)
        ' Only the codes are kept, because departments are only checked for existence. HashSet.Add
        ' ignores repeats.
        For Each acct In poApi.GetDepartments
            allDepartments.Add(acct.Code)
        Next

        'Hentes på nytt hver gang for å forsøke å følge med i C1
        Dim allProjects As New HashSet(Of String)
        For Each acct In poApi.GetProjects
            allProjects.Add(acct.Code)
        Next

        ' Read only for PostVat. When it is off, externalImportReference is never set on any
        ' voucher.
        Dim currentSetup As New Setup
        ' Origins other than the three handled below fall through, and nothing is posted.
        Select Case vouchers(0).VoucherOrigin
            Case VoucherOriginEnum.CashJournal, VoucherOriginEnum.WebJournal
                Dim allCjLines As New List(Of PowerOfficeGo.CashJournalVoucher)
                ' Starting at -1 makes the first kept line always open a new voucher, provided no
                ' voucher is numbered -1.
                Dim LastVoucherNo As Integer = -1
                Dim currentLine As PowerOfficeGo.CashJournalVoucher = Nothing
                For Each VoucherLine In vouchers
                    ' Skips lines with a negative VatCode and lines whose amount rounds to zero at
                    ' two decimals. For example, 0.004 rounds to 0.00 and is skipped, while 0.005
                    ' rounds away from zero to 0.01 and is kept. A skipped line never opens a
                    ' voucher.
                    If VoucherLine.VatCode >= 0 AndAlso Round(VoucherLine.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                        If VoucherLine.VoucherNo <> LastVoucherNo Then
                            currentLine = New PowerOfficeGo.CashJournalVoucher
                            Select Case VoucherLine.VoucherOrigin
                                Case VoucherOriginEnum.CashJournal
                                    currentLine.description = $"Kassejournal {JournalNo} (B{VoucherLine.VoucherNo})"
                                    ' For example, JournalNo 12 and voucher 3 give the reference
                                    ' CJ12B3. The description is always set, whatever PostVat
                                    ' holds.
                                    If currentSetup.PostVat Then currentLine.externalImportReference = $"CJ{JournalNo}B{VoucherLine.VoucherNo}"
                                Case VoucherOriginEnum.InvoiceJournal
                                    currentLine.description = $"Fakturajournal {JournalNo} (B{VoucherLine.VoucherNo})"
                                    If currentSetup.PostVat Then currentLine.externalImportReference = $"IJ{JournalNo}B{VoucherLine.VoucherNo}"
                                Case VoucherOriginEnum.WebJournal
                                    currentLine.description = $"Webjournal {JournalNo} (B{VoucherLine.VoucherNo})"
                                    If currentSetup.PostVat Then currentLine.externalImportReference = $"WJ{JournalNo}B{VoucherLine.VoucherNo}"
                            End Select
                            currentLine.importedVoucherNo = VoucherLine.VoucherNo
                            allCjLines.Add(currentLine)
                            LastVoucherNo = VoucherLine.VoucherNo
                        End If
                        ' Each kept line becomes one line of the voucher currently open in
                        ' currentLine.
                        Dim newLine As New PowerOfficeGo.CashJournalVoucherLine
                        newLine.accountCode = VoucherLine.Account
                        If Not String.IsNullOrWhiteSpace(VoucherLine.KidCode) Then
                            newLine.cid = VoucherLine.KidCode
                        End If
                        newLine.date = VoucherLine.VoucherDate
                        ' A department or project of 0 or below means none. The codes are sent as
                        ' text so they can be checked against the fetched hash sets.
                        If VoucherLine.Department > 0 Then
                            newLine.departmentCode = CStr(VoucherLine.Department)
                        End If
                        newLine.description = VoucherLine.Description
                        If VoucherLine.Project > 0 Then
                            newLine.projectCode = CStr(VoucherLine.Project)
                        End If
                        ' A VatCode of 0 on a ledger account uses FreeVatCode, or
                        ' VatAccountsEnum.None if that is empty. A VatCode of 0 on any other
                        ' account type uses VatCodeEnum.NoVat. CStr turns an enum member into its
                        ' numeric text.
                        If VoucherLine.VatCode = 0 Then
                            If VoucherLine.AccountType = AccountTypeEnum.Account Then
                                If String.IsNullOrEmpty(VoucherLine.FreeVatCode) Then
                                    newLine.vatCode = CStr(Account.VatAccountsEnum.None)
                                Else
                                    newLine.vatCode = VoucherLine.FreeVatCode
                                End If
                            Else
                                newLine.vatCode = CStr(Account.VatCodeEnum.NoVat)
                            End If
                        Else
                            ' For a positive VatCode, the cached Vat record's ExternalVatCode is
                            ' used when it is filled in. Otherwise the code is chosen from the VAT
                            ' percentage.
                            If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(VoucherLine.VatCode).ExternalVatCode) Then
                                ' Percentages from 6 to 12 map to the eighteen-percent base code,
                                ' and 13 to 18 map to the twenty-five-percent base code. Anything
                                ' else, for example 25, maps to Normal.
                                Select Case Cache(Of Vat).GetID(VoucherLine.VatCode).Percentage
                                    Case 6 To 12 : newLine.vatCode = CStr(Account.VatAccountsEnum.NormalEighteenPercentBase)
                                    Case 13 To 18 : newLine.vatCode = CStr(Account.VatAccountsEnum.NormalTwentyFivePercentBase)
                                    Case Else : newLine.vatCode = CStr(Account.VatAccountsEnum.Normal)
                                End Select
                            Else
                                newLine.vatCode = Cache(Of Vat).GetID(VoucherLine.VatCode).ExternalVatCode
                            End If
                        End If
                        ' With a known currency, the amount is sent in that currency, and the rate
                        ' is gross divided by currency amount. For example, 1050 over 100 gives a
                        ' rate of 10.5. Without one, the gross amount is sent as is.
                        Dim curr = GetCurrency(VoucherLine.Currency)
                        If curr IsNot Nothing Then
                            newLine.currencyCode = curr.ISO
                            newLine.currencyRate = VoucherLine.BrtoAmount / VoucherLine.CurrencyAmount
                            newLine.amount = VoucherLine.CurrencyAmount
                        Else
                            newLine.amount = VoucherLine.BrtoAmount
                        End If
                        ' Customer lines skip the ledger VAT check and only make sure the customer
                        ' exists, creating it from the line's Customer data when that is present.
                        If VoucherLine.AccountType = AccountTypeEnum.Customer Then
                            If Not poApi.CustomerExists(VoucherLine.Account) Then
                                If VoucherLine.Customer IsNot Nothing Then
                                    poApi.CreateCustomer(VoucherLine.Customer)
                                Else
                                    Throw New WarningException($"Kunde {VoucherLine.Account} mangler i PowerOffice Go. Den mangler også Galderel så vi får ikke opprettet den")
                                End If
                            End If
                        Else
                            ' The account must be in the fetched list. A locked VAT code must
                            ' equal the resolved code exactly. Otherwise the resolved code must be
                            ' one of allowedVatCodes. A Nothing code is let through.
                            Dim allowedVatcodesAccount As PowerOfficeGo.GeneralLedgerAccount = Nothing
                            If allAccounts.TryGetValue(VoucherLine.Account, allowedVatcodesAccount) Then
                                If allowedVatcodesAccount.IsVatCodeLockedAfterPosting Then
                                    If allowedVatcodesAccount.VatCode <> newLine.vatCode Then
                                        Throw New WarningException($"Konto {VoucherLine.Account} støtter ikke mvakoden {newLine.vatCode}. Den er låst til {allowedVatcodesAccount.VatCode}")
                                    End If
                                Else
                                    If newLine.vatCode IsNot Nothing AndAlso Not allowedVatCodes.Contains(newLine.vatCode) Then
                                        Throw New WarningException($"Konto {VoucherLine.Account} støtter ikke mvakoden {newLine.vatCode}. Gyldige koder er {String.Join(", ", allowedVatCodes)}")
                                    End If
                                End If
                            Else
                                Throw New WarningException($"Konto {VoucherLine.Account} mangler i PowerOffice Go")
                            End If
                        End If
                        ' Departments must already exist, because this path never creates them.
                        If Not String.IsNullOrEmpty(newLine.departmentCode) AndAlso Not allDepartments.Contains(newLine.departmentCode) Then
                            Throw New WarningException($"Avdeling {newLine.departmentCode} mangler i PowerOffice Go")
                        End If
                        ' A missing project is created from its number. Any exception from
                        ' CreateProject is discarded and the code is still recorded, so each
                        ' missing project is tried at most once per call.
                        If Not String.IsNullOrEmpty(newLine.projectCode) AndAlso Not allProjects.Contains(newLine.projectCode) Then
                            Dim newProject As New Project With {
                                .ProjectNo = VoucherLine.Project
                            }
                            Try
                                poApi.CreateProject(newProject)
                            Catch ex As Exception
                            End Try
                            allProjects.Add(newLine.projectCode)
                        End If
                        ' Added to the voucher opened by this line or by an earlier line with the
                        ' same number.
                        currentLine.lines.Add(newLine)
                    End If
                Next

                ' Posting starts only after every line has passed validation, so a validation
                ' error posts nothing. Each successful post returns a string, kept here for
                ' reversal.
                Dim completed As New List(Of String)
                Try
                    For Each cjVoucher In allCjLines
                        completed.Add(poApi.PostCashJournalVoucher(cjVoucher))
                    Next
                Catch ex As Exception
                    ' If the very first post fails, the original exception is rethrown unchanged.
                    ' Otherwise each earlier voucher gets a reversal attempt. Reversal errors are
                    ' collected, and the message reports either those errors or how many vouchers
                    ' were reversed.
                    If completed.Count = 0 Then
                        Throw
                    Else
                        Dim antiCompleted As New List(Of String)
                        For Each vo In completed
                            Try
                                poApi.ReverseOutgoingInvoiceVoucher(vo)
                            Catch ex2 As Exception
                                antiCompleted.Add(ex2.Message)
                            End Try
                        Next
                        If antiCompleted.Count > 0 Then
                            Throw New WarningException($"Opplasting av et bilag til PowerOffice feilet:{vbNewLine}{ex.Message}{vbNewLine}{vbNewLine}Ikke alle bilag sendt fram til feilen ble reversert:{vbNewLine}{String.Join(vbNewLine, antiCompleted.ToArray)}")
                        Else
                            Throw New WarningException($"Opplasting av et bilag til PowerOffice feilet:{vbNewLine}{ex.Message}{vbNewLine}{vbNewLine}Alle bilag sendt fram til feilen ble reversert ({completed.Count} stk)")
                        End If
                    End If
                End Try
            ' Customer lines fill the invoice header: customer, KID, currency, due date,
            ' department, project, invoice number and date. All other lines become invoice lines.
            ' Lines are filtered and grouped the same way as in the cash-journal path.
            Case VoucherOriginEnum.InvoiceJournal
                'Utgående faktura som ikke skal sendes
                Dim allOutgoingInvoices As New List(Of PowerOfficeGo.OutgoingInvoiceVoucher)
                Dim LastVoucherNo As Integer = -1
                Dim currentLine As PowerOfficeGo.OutgoingInvoiceVoucher = Nothing
                For Each VoucherLine In vouchers
                    If VoucherLine.VatCode >= 0 AndAlso Round(VoucherLine.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                        If VoucherLine.VoucherNo <> LastVoucherNo Then
                            currentLine = New PowerOfficeGo.OutgoingInvoiceVoucher
                            currentLine.description = $"Fakturajournal {JournalNo} (B{VoucherLine.VoucherNo})"
                            ' For example, JournalNo 12 and voucher 3 give IJ12B3.
                            If currentSetup.PostVat Then currentLine.externalImportReference = $"IJ{JournalNo}B{VoucherLine.VoucherNo}"
                            currentLine.importedVoucherNo = VoucherLine.VoucherNo
                            ' Now is only a default. A customer line in the same voucher
                            ' overwrites it with that line's VoucherDate.
                            currentLine.voucherDate = Now
                            allOutgoingInvoices.Add(currentLine)
                            LastVoucherNo = VoucherLine.VoucherNo
                        End If
                        If VoucherLine.AccountType = AccountTypeEnum.Customer Then
                            If Not poApi.CustomerExists(VoucherLine.Account) Then
                                If VoucherLine.Customer IsNot Nothing Then
                                    poApi.CreateCustomer(VoucherLine.Customer)
                                Else
                                    Throw New WarningException($"Kunde {VoucherLine.Account} mangler i PowerOffice Go. Den mangler også Galderel så vi får ikke opprettet den")
                                End If
                            End If
                            If Not String.IsNullOrWhiteSpace(VoucherLine.KidCode) Then
                                currentLine.cid = VoucherLine.KidCode
                            End If
                            Dim curr = GetCurrency(VoucherLine.Currency)
                            If curr IsNot Nothing Then
                                currentLine.currencyCode = curr.ISO
                                currentLine.currencyRate = VoucherLine.BrtoAmount / VoucherLine.CurrencyAmount
                            Else
                                ' NOK is written explicitly when no known currency is found.
                                currentLine.currencyCode = "NOK"
                            End If
                            If VoucherLine.DueDate.HasValue Then currentLine.dueDate = VoucherLine.DueDate.Value
                            If VoucherLine.Department > 0 Then
                                currentLine.departmentCode = CStr(VoucherLine.Department)
                            End If
                            If VoucherLine.Project > 0 Then
                                currentLine.projectCode = CStr(VoucherLine.Project)
                            End If
                            ' The voucher number also serves as the invoice number.
                            currentLine.invoiceNo = VoucherLine.VoucherNo
                            currentLine.voucherDate = VoucherLine.VoucherDate
                            currentLine.customerCode = VoucherLine.Account
                        Else
                            Dim newLine As New PowerOfficeGo.OutgoingInvoiceVoucherLine
                            newLine.accountCode = VoucherLine.Account
                            ' The gross amount's sign is flipped. For example, a gross amount of
                            ' -800 becomes an invoice line of 800. It stays in the base currency
                            ' until it is converted just before posting.
                            newLine.amount = -VoucherLine.BrtoAmount
                            If VoucherLine.Department > 0 Then
                                newLine.departmentCode = CStr(VoucherLine.Department)
                            End If
                            newLine.description = VoucherLine.Description
                            newLine.date = VoucherLine.VoucherDate
                            If VoucherLine.Project > 0 Then
                                newLine.projectCode = CStr(VoucherLine.Project)
                            End If
                            ' The VAT code is resolved by the same rules as in the cash-journal
                            ' path.
                            If VoucherLine.VatCode = 0 Then
                                If VoucherLine.AccountType = AccountTypeEnum.Account Then
                                    If String.IsNullOrEmpty(VoucherLine.FreeVatCode) Then
                                        newLine.vatCode = CStr(Account.VatAccountsEnum.None)
                                    Else
                                        newLine.vatCode = VoucherLine.FreeVatCode
                                    End If
                                Else
                                    newLine.vatCode = CStr(Account.VatCodeEnum.NoVat)
                                End If
                            Else
                                If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(VoucherLine.VatCode).ExternalVatCode) Then
                                    Select Case Cache(Of Vat).GetID(VoucherLine.VatCode).Percentage
                                        Case 6 To 12 : newLine.vatCode = CStr(Account.VatAccountsEnum.NormalEighteenPercentBase)
                                        Case 13 To 18 : newLine.vatCode = CStr(Account.VatAccountsEnum.NormalTwentyFivePercentBase)
                                        Case Else : newLine.vatCode = CStr(Account.VatAccountsEnum.Normal)
                                    End Select
                                Else
                                    newLine.vatCode = Cache(Of Vat).GetID(VoucherLine.VatCode).ExternalVatCode
                                End If
                            End If
                            ' The account and VAT code checks match the cash-journal path.
                            Dim allowedVatcodesAccount As PowerOfficeGo.GeneralLedgerAccount = Nothing
                            If allAccounts.TryGetValue(VoucherLine.Account, allowedVatcodesAccount) Then
                                If allowedVatcodesAccount.IsVatCodeLockedAfterPosting Then
                                    If allowedVatcodesAccount.VatCode <> newLine.vatCode Then
                                        Throw New WarningException($"Konto {VoucherLine.Account} støtter ikke mvakoden {newLine.vatCode}. Den er låst til {allowedVatcodesAccount.VatCode}")
                                    End If
                                Else
                                    If newLine.vatCode IsNot Nothing AndAlso Not allowedVatCodes.Contains(newLine.vatCode) Then
                                        Throw New WarningException($"Konto {VoucherLine.Account} støtter ikke mvakoden {newLine.vatCode}. Gyldige koder er {String.Join(", ", allowedVatCodes)}")
                                    End If
                                End If
                            Else
                                Throw New WarningException($"Konto {VoucherLine.Account} mangler i PowerOffice Go")
                            End If
                            If Not String.IsNullOrEmpty(newLine.departmentCode) AndAlso Not allDepartments.Contains(newLine.departmentCode) Then
                                Throw New WarningException($"Avdeling {newLine.departmentCode} mangler i PowerOffice Go")
                            End If
                            ' Unlike the cash-journal path, a missing project is rejected here
                            ' rather than created.
                            If Not String.IsNullOrEmpty(newLine.projectCode) AndAlso Not allProjects.Contains(newLine.projectCode) Then
                                Throw New WarningException($"Prosjekt {newLine.projectCode} mangler i PowerOffice Go")
                            End If
                            currentLine.lines.Add(newLine)
                        End If
                    End If
                Next

                Dim completed As New List(Of String)
                Try
                    For Each invoiceVoucher In allOutgoingInvoices
                        ' Line amounts are converted into the invoice currency only now, by
                        ' dividing by the rate. For example, 1050 at rate 10.5 becomes 100. The
                        ' division changes the line objects themselves.
                        If invoiceVoucher.currencyRate.HasValue Then
                            For Each ln In invoiceVoucher.lines
                                ln.amount /= invoiceVoucher.currencyRate
                            Next
                        End If
                        ' When no customer line set customerCode, it is still 0, and the voucher
                        ' is posted as a manual journal voucher instead of an outgoing invoice.
                        If invoiceVoucher.customerCode = 0 Then
                            completed.Add(poApi.PostManualJournalVoucher(invoiceVoucher))
                        Else
                            completed.Add(poApi.PostOutgoingInvoiceVoucher(invoiceVoucher))
                        End If
                    Next
                Catch ex As Exception
                    ' On a failed post, this uses the same rethrow-or-reverse handling as the
                    ' cash-journal path, with invoice wording in the messages.
                    If completed.Count = 0 Then
                        Throw
                    Else
                        Dim antiCompleted As New List(Of String)
                        For Each vo In completed
                            Try
                                poApi.ReverseOutgoingInvoiceVoucher(vo)
                            Catch ex2 As Exception
                                antiCompleted.Add(ex2.Message)
                            End Try
                        Next
                        If antiCompleted.Count > 0 Then
                            Throw New WarningException($"Opplasting av et fakturabilag til PowerOffice feilet:{vbNewLine}{ex.Message}{vbNewLine}{vbNewLine}Ikke alle bilag sendt fram til feilen ble reversert:{vbNewLine}{String.Join(vbNewLine, antiCompleted.ToArray)}")
                        Else
                            Throw New WarningException($"Opplasting av et fakturabilag til PowerOffice feilet:{vbNewLine}{ex.Message}{vbNewLine}{vbNewLine}Alle bilag sendt fram til feilen ble reversert ({completed.Count} stk)")
                        End If
                    End If
                End Try
        End Select
    End Function

    ''' <summary>
    ''' Currencies are refreshed first, so GetCurrency below sees current rates. Success returns
    ''' Nothing. Every failure reaches the caller as a WarningException, and FileName is not read.
    ''' </summary>
    Private Shared Function SendToAltalioApi(FileName As String, vouchers As List(Of Voucher), JournalNo As Integer) As String
        RefreshCurrencies()
        Dim altalioLicApi As New DRANEVEX.no.galderel.galderellicence.GaldeRelLicence
        Dim serverInfo As AccountingServerInfo
        ' Any error from the lookup is replaced by a generic connection warning, and the original
        ' exception is not kept.
        Try
            serverInfo = altalioLicApi.GetAccoutingServerInfo("YOUR_ACCOUNTING_SERVER_KEY")
        Catch ex As Exception
            Throw New WarningException("Tilkoblingsfeil")
        End Try

        Dim signature As String
        ' The signature is the Base64 form of a SHA-256 hash of "ALTALIO", the licence number and a
        ' fixed salt, encoded as UTF-8. The 32-byte hash always gives a 44-character string.
        Using crypt As SHA256 = SHA256.Create
            signature = Convert.ToBase64String(crypt.ComputeHash(Encoding.UTF8.GetBytes("ALTALIO" & Setup.SharedLicenceNo & "YOUR_SIGNATURE_SALT")))
        End Using

        ' The client is built from the server's base URL, the licence number and the signature
        ' computed above.
        Dim altalioApiClient = New AltalioApi(serverInfo.AltalioBaseUrl, Setup.SharedLicenceNo, signature)
        Dim bundle As New AltalioApi.Bundle
        bundle.JournalNo = JournalNo
        ' The bundle's origin comes from the first voucher. With an empty list, the origin keeps
        ' its default and the bundle holds no vouchers.
        If vouchers.Count > 0 Then bundle.VoucherOrigin = vouchers(0).VoucherOrigin

        For Each sourceVoucher In vouchers
            ' Customers are included only for lines carrying a Customer with an ID above 0.
            If sourceVoucher.Customer IsNot Nothing AndAlso sourceVoucher.Customer.ID > 0 Then
                Dim cust As New AltalioApi.Customer
                cust.CustomerNo = sourceVoucher.Customer.CustomerNo
                ' Only CustomerNo is set when Contains is checked. The other fields are copied
                ' only when the bundle holds no matching customer yet.
                If Not bundle.Customers.Contains(cust) Then
                    cust.CompanyNo = sourceVoucher.Customer.CompanyNo
                    cust.Contact = sourceVoucher.Customer.Contact
                    cust.CountryCode = sourceVoucher.Customer.MailingCountry.Alpha2
                    cust.Email = sourceVoucher.Customer.Email
                    cust.Email2 = sourceVoucher.Customer.Email2
                    cust.InvoiceEmail = sourceVoucher.Customer.InvoiceEmail
                    cust.MailingAddress = sourceVoucher.Customer.MailingAddress
                    cust.MailingAddress2 = sourceVoucher.Customer.MailingAddress2
                    cust.MailingCity = sourceVoucher.Customer.MailingCity
                    cust.MailingZip = sourceVoucher.Customer.MailingZip
                    cust.Name = sourceVoucher.Customer.Name
                    cust.PaymentTermDays = sourceVoucher.Customer.PaymentTerm.Days
                    cust.PaymentTermMonths = sourceVoucher.Customer.PaymentTerm.Months
                    cust.Phone = sourceVoucher.Customer.Telephone
                    cust.Phone2 = sourceVoucher.Customer.Phone
                    cust.ReminderEmail = sourceVoucher.Customer.ReminderEmail
                    cust.Telefax = sourceVoucher.Customer.Telefax
                    cust.VisitingAddress = sourceVoucher.Customer.VisitingAddress
                    cust.VisitingCity = sourceVoucher.Customer.VisitingCity
                    cust.VisitingZip = sourceVoucher.Customer.VisitingZip
                    bundle.Customers.Add(cust)
                End If
            End If
            If sourceVoucher.Project > 0 Then
                Dim proj As New AltalioApi.Project
                proj.ProjectNo = sourceVoucher.Project
                ' A new Project with this number is used, and its details are added only when its
                ' ID is above 0. Otherwise the project is left out of the bundle, while the
                ' voucher still carries the number.
                If Not bundle.Projects.Contains(proj) Then
                    Dim altalioProj As New Project
                    altalioProj.ProjectNo = proj.ProjectNo
                    If altalioProj.ID > 0 Then
                        proj.Name = altalioProj.Name
                        proj.Description = altalioProj.Description
                        proj.StartDate = altalioProj.StartDate
                        proj.StopDate = altalioProj.StopDate
                        bundle.Projects.Add(proj)
                    End If
                End If
            End If
            If sourceVoucher.Department > 0 Then
                Dim dep As New AltalioApi.Department
                dep.DepartmentNo = sourceVoucher.Department
                ' Departments follow the same rule: the entry is included only when the looked-up
                ' ID is above 0.
                If Not bundle.Departments.Contains(dep) Then
                    Dim altalioDep As New Department
                    altalioDep.DepartmentNo = dep.DepartmentNo
                    If altalioDep.ID > 0 Then
                        dep.Name = altalioDep.Name
                        bundle.Departments.Add(dep)
                    End If
                End If
            End If
            If sourceVoucher.AcObject > 0 Then
                Dim obj As New AltalioApi.AcObject
                obj.AcObjectNo = sourceVoucher.AcObject
                ' Objects are added by the same rule as departments.
                If Not bundle.AcObjects.Contains(obj) Then
                    Dim altalioObj As New AcObject
                    altalioObj.AcObjectNo = obj.AcObjectNo
                    If altalioObj.ID > 0 Then
                        obj.Name = altalioObj.Name
                        bundle.AcObjects.Add(obj)
                    End If
                End If
            End If
            If Not String.IsNullOrWhiteSpace(sourceVoucher.Currency) Then
                Dim curr As New AltalioApi.Currency
                curr.ISO = sourceVoucher.Currency
                ' A currency entry is added only when GetCurrency knows the ISO code. The voucher
                ' still carries the ISO code either way.
                If Not bundle.Currencies.Contains(curr) Then
                    Dim altalioCurr = GetCurrency(sourceVoucher.Currency)
                    If altalioCurr IsNot Nothing Then
                        curr.AccountingCurrencyCode = altalioCurr.AccountingCurrencyCode
                        curr.ExchangeRate = altalioCurr.ExchangeRate
                        curr.ExchangeUnit = altalioCurr.ExchangeUnit
                        curr.Name = altalioCurr.Name
                        bundle.Currencies.Add(curr)
                    End If
                End If
            End If
            ' Every line is copied, including zero amounts and negative VAT codes, unlike the
            ' PowerOfficeGo path, which filters those out.
            Dim vou As New AltalioApi.Voucher
            vou.Account = sourceVoucher.Account
            vou.AccountType = sourceVoucher.AccountType
            vou.AcObject = sourceVoucher.AcObject
            vou.Amount = sourceVoucher.Amount
            vou.BrtoAmount = sourceVoucher.BrtoAmount
            vou.CurrencyAmount = sourceVoucher.CurrencyAmount
            vou.CurrencyISO = sourceVoucher.Currency
            vou.Department = sourceVoucher.Department
            vou.Description = sourceVoucher.Description
            vou.DueDate = sourceVoucher.DueDate
            ' A VatCode of 0 sends FreeVatCode, a positive code sends the cached Vat's
            ' ExternalVatCode, and a negative code leaves ExternalVatCode unset.
            If sourceVoucher.VatCode = 0 Then
                vou.ExternalVatCode = sourceVoucher.FreeVatCode
            ElseIf sourceVoucher.VatCode > 0 Then
                vou.ExternalVatCode = Cache(Of Vat).GetID(sourceVoucher.VatCode).ExternalVatCode
            End If
            vou.InvoiceNo = sourceVoucher.InvoiceNo
            vou.KidCode = sourceVoucher.KidCode
            vou.Project = sourceVoucher.Project
            vou.VatAmount = sourceVoucher.VatAmount
            vou.VatCode = sourceVoucher.VatCode
            vou.VatPercentage = sourceVoucher.VatPercentage
            vou.VoucherDate = sourceVoucher.VoucherDate
            vou.VoucherNo = sourceVoucher.VoucherNo
            vou.VoucherType = sourceVoucher.VoucherType
            bundle.Vouchers.Add(vou)
        Next

        ' On failure, the message is chosen in this order: userMessage, then developerMessage,
        ' then a nonzero errorCode, else an unknown-cause text. For userMessage, moreInfo is
        ' passed as the WarningException help URL argument.
        If Not altalioApiClient.PostVouchers(bundle, serverInfo.AltalioEndpoint) Then
            If altalioApiClient.LastErrorResponse Is Nothing Then
                Throw New WarningException("Kunne ikke sende bilag av ukjent årsak")
            Else
                If String.IsNullOrWhiteSpace(altalioApiClient.LastErrorResponse.userMessage) Then
                    If String.IsNullOrWhiteSpace(altalioApiClient.LastErrorResponse.developerMessage) Then
                        If altalioApiClient.LastErrorResponse.errorCode = 0 Then
                            Throw New WarningException("Kunne ikke sende bilag av ukjent årsak")
                        Else
                            Throw New WarningException("Kunne ikke sende bilag. Feilkode: " & altalioApiClient.LastErrorResponse.errorCode)
                        End If
                    Else
                        Throw New WarningException("Kunne ikke sende bilag: " & altalioApiClient.LastErrorResponse.developerMessage)
                    End If
                Else
                    Throw New WarningException("Kunne ikke sende bilag: " & altalioApiClient.LastErrorResponse.userMessage, altalioApiClient.LastErrorResponse.moreInfo)
                End If
            End If
        End If
        ' Nothing signals success. Any failure has already left the method by throwing.
        Return Nothing
    End Function

End Class
