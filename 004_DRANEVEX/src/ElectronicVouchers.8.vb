' Posts a journal's voucher rows to Tripletex, Systima or Fiken, with one private shared function
' per service. Each function logs in first, and Systima and Fiken then choose the company whose
' organisation number matches the local setup. Rows are walked in order: filtered rows are
' dropped, a change of VoucherNo starts a new voucher, and each remaining row becomes one posting
' or line with mapped account, customer and VAT code, plus project and department for Tripletex.
' Missing customers are created during that walk, and vouchers are sent only after every row has
' been built.
Imports PELLANOR

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Tripletex path: employeeToken is used to log in, and queryParameters is an
    ''' ampersand-separated list of name=value pairs sent with every voucher post. Login and
    ''' customer problems raise a WarningException, while a failed voucher upload raises a plain
    ''' Exception.
    ''' </summary>
    Private Shared Function SendToTripletex(ByVal FileName As String, ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, employeeToken As String, queryParameters As String) As String
        Dim e As New Tripletex
        ' Every step below needs a successful Connect. On failure nothing is looked up or posted,
        ' and a warning carrying the service's last error is thrown.
        If e.Connect(employeeToken) Then
            ' Looks up account 1500, the account every customer row is posted to. The returned id
            ' is not kept here and is fetched again for each customer row.
            e.GetAccountId(1500)

            'First populate both customers, projects and departments
            For Each r As Voucher In vouchers
                ' Customer rows carry a customer number in Account rather than a ledger account,
                ' so this pre-pass looks up accounts only for the other rows.
                If r.AccountType <> AccountTypeEnum.Customer Then
                    e.GetAccountId(r.Account)
                End If
                ' Projects and departments are requested here once per row and requested again
                ' when the postings are built below.
                If r.Project > 0 Then
                    e.GetProjectId(r.Project)
                End If
                If r.Department > 0 Then
                    e.GetDepartmentId(r.Department)
                End If
            Next

            ' -1 matches no real voucher number, so the first kept row always opens a new voucher.
            ' Rows must arrive grouped by VoucherNo, because a number that reappears after a
            ' different one opens a second Tripletex voucher with the same description.
            Dim VoucherNo As Integer = -1
            Dim vchs As New List(Of Tripletex.Voucher)
            Dim v As Tripletex.Voucher = Nothing
            For Each r As Voucher In vouchers
                ' Rows with VatCode -1, and rows whose gross amount rounds to 0.00 (for example
                ' 0.004), are skipped entirely, so they never open a voucher or add a posting.
                If r.VatCode >= 0 AndAlso Math.Round(r.BrtoAmount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                    'Collect into distinct vouchers (Tripletex only accepts 'nice' vouchers)
                    If r.VoucherNo <> VoucherNo Then
                        VoucherNo = r.VoucherNo
                        v = New Tripletex.Voucher
                        v.date = r.VoucherDate
                        Select Case r.VoucherOrigin
                            Case VoucherOriginEnum.CashJournal
                                ' Example: journal 12, voucher 345 from the cash journal gives
                                ' "Kassejournal 12 (B345)". Any other origin leaves the
                                ' description unset.
                                v.description = "Kassejournal " & JournalNo & " (B" & r.VoucherNo & ")"
                            Case VoucherOriginEnum.InvoiceJournal
                                v.description = "Fakturajournal " & JournalNo & " (B" & r.VoucherNo & ")"
                            Case VoucherOriginEnum.WebJournal
                                v.description = "Webjournal " & JournalNo & " (B" & r.VoucherNo & ")"
                        End Select
                        v.year = r.VoucherDate.Year
                        vchs.Add(v)
                    End If
                    'Create trans
                    Dim pst As New Tripletex.Posting
                    ' The posting is attached before its fields are filled, so the row number set
                    ' at the end equals its 1-based position in this voucher.
                    v.postings.Add(pst)
                    If r.AccountType = AccountTypeEnum.Customer Then
                        'Debet 1500 Customer
                        pst.account.id = e.GetAccountId(1500)
                        ' GetCustomerId gives a negative value when the lookup fails, 0 when no
                        ' customer matches the number in Account, and the Tripletex id otherwise.
                        ' The checks below rely on these three cases.
                        Dim CustomerID As Integer = CInt(e.GetCustomerId(r.Account, False))
                        If CustomerID < 0 Then
                            Throw New ComponentModel.WarningException("Feil ved søk på kunde: " & e.LastErrorMessage)
                        End If
                        If CustomerID = 0 Then
                            ' A customer is created only when the row carries a stored customer
                            ' with a positive ID. Otherwise the send stops here, before any
                            ' voucher has been uploaded.
                            If r.Customer IsNot Nothing AndAlso r.Customer.ID > 0 Then
                                CustomerID = CInt(e.PostCustomer(r.Customer))
                                If CustomerID < 0 Then
                                    Throw New ComponentModel.WarningException($"Feil ved opprettelse av kunde {r.Customer.CustomerNo}: {e.LastErrorMessage}")
                                End If
                            Else
                                'WebJournal has no voucherdetails updated with customer info
                                Throw New ComponentModel.WarningException($"Kundenummer {r.Account} mangler i Tripletex.")
                            End If
                        End If
                        pst.customer = New Tripletex.CustomerSupplier
                        pst.customer.id = CustomerID
                        If r.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
                            'Add invoice number
                            pst.invoiceNumber = r.VoucherNo
                        End If
                    Else
                        'Find account debit
                        pst.account.id = e.GetAccountId(r.Account)
                    End If
                    'Amount
                    pst.amountGross = Math.Round(r.BrtoAmount, 2, MidpointRounding.AwayFromZero)
                    ' Both amounts get the same value, rounded to cents with midpoints away from
                    ' zero, so 12.125 becomes 12.13 and -12.125 becomes -12.13.
                    pst.amountGrossCurrency = Math.Round(r.BrtoAmount, 2, MidpointRounding.AwayFromZero)
                    pst.date = r.VoucherDate
                    pst.description = r.Description
                    'VAT
                    If r.VatCode = 0 Then
                        ' VAT code 0 means VAT-free. Only Sales rows get a VAT type here, and
                        ' other rows with code 0 are posted without one.
                        If r.AccountType = AccountTypeEnum.Sales Then
                            If String.IsNullOrEmpty(r.FreeVatCode) Then
                                'MVA 0%
                                pst.vatType = New Tripletex.VatType
                                'Generer mva-fri konto (3 für 0, 5 til 25, 1 for 15 i Tripletex system)
                                If r.Account < 3000 Then
                                    ' With no explicit free code, accounts below 3000 use
                                    ' Tripletex code "0" and accounts from 3000 up use "5", so
                                    ' account 3100 gets "5".
                                    pst.vatType.id = e.GetVatId("0")
                                Else
                                    pst.vatType.id = e.GetVatId("5")
                                End If
                            Else
                                pst.vatType = New Tripletex.VatType
                                pst.vatType.id = e.GetVatId(r.FreeVatCode)
                            End If
                        End If
                    Else
                        pst.vatType = New Tripletex.VatType
                        ' When the VAT entry has an ExternalVatCode, it is passed through
                        ' unchanged. Otherwise the code is chosen from the percentage below.
                        If PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode <> String.Empty Then
                            pst.vatType.id = e.GetVatId(PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode)
                        Else
                            Select Case PELLANOR.Cache(Of Vat).GetID(r.VatCode).Percentage
                                ' Case ranges are tested top down, so exactly 14 percent matches
                                ' this first range and gives 33. A value of 15 gives 31, and 25 or
                                ' any value outside 6 to 20 gives 3.
                                Case 6 To 14
                                    pst.vatType.id = e.GetVatId("33")
                                Case 14 To 20
                                    pst.vatType.id = e.GetVatId("31")
                                Case Else
                                    pst.vatType.id = e.GetVatId("3")
                            End Select
                        End If
                    End If
                    'department
                    If r.Project > 0 Then
                        pst.project = New Tripletex.Project
                        pst.project.id = e.GetProjectId(r.Project)
                    End If
                    If r.Department > 0 Then
                        pst.department = New Tripletex.Department
                        pst.department.id = e.GetDepartmentId(r.Department)
                    End If
                    ' Row numbers start at 1 and restart for every voucher, because Count already
                    ' includes this posting.
                    pst.row = v.postings.Count
                End If
            Next

            ' Parses queryParameters into the dictionary sent with each post. Keys are trimmed and
            ' compared case-sensitively, except that any casing of sendtoledger becomes
            ' sendToLedger. A repeated key appends its untrimmed value after a comma, so
            ' "fields=a&fields=b" gives fields="a,b". A pair without "=" is stored with an empty
            ' value, and text after a second "=" is dropped.
            Dim Params As New Dictionary(Of String, String)
            Dim hasAddSendToLedgerParameter As Boolean = False
            If Not String.IsNullOrEmpty(queryParameters) Then
                Dim parameterPairs() As String = queryParameters.Split("&"c)
                For Each parameterPair As String In parameterPairs
                    Dim parameterValues() As String = parameterPair.Split("="c)
                    If Not String.IsNullOrWhiteSpace(parameterValues(0)) Then
                        If parameterValues(0).Trim.ToLower = "sendtoledger" Then
                            hasAddSendToLedgerParameter = True
                            parameterValues(0) = "sendToLedger"
                        End If
                        If Params.ContainsKey(parameterValues(0).Trim) Then
                            If parameterValues.Count > 1 Then
                                Params(parameterValues(0).Trim) &= "," & parameterValues(1)
                            End If
                            'Add input parameter
                        Else
                            If parameterValues.Count > 1 Then
                                'Verdi
                                Params.Add(parameterValues(0).Trim, parameterValues(1).Trim)
                            Else
                                Params.Add(parameterValues(0).Trim, String.Empty)
                            End If
                        End If
                    End If
                Next
            End If

            ' Without an explicit sendToLedger, vouchers are posted with sendToLedger=false.
            If hasAddSendToLedgerParameter = False Then
                Params.Add("sendToLedger", "false")
            End If

            ' Vouchers are posted one at a time in build order, and the first failure ends the
            ' loop with an exception. Vouchers posted before the failure stay in Tripletex, which
            ' is why failures after the first ask the user to remove them.
            For i As Integer = 0 To vchs.Count - 1
                If e.PostVoucher(vchs(i), Params) = -1 Then
                    'Errror on posting
                    If i = 0 Then
                        Throw New Exception($"Opplasting av bilag {vchs(i).description} feilet.{vbCrLf}{e.LastErrorMessage}")
                    Else
                        Throw New Exception($"Opplasting av bilag {vchs(i).description} feilet. NB! Husk å fjerne bilagene som ble lastet opp til Tripletex før feilen kom.{vbCrLf}{e.LastErrorMessage}")
                    End If
                End If
            Next
        Else
            Throw New ComponentModel.WarningException("Kunne ikke logge inn på Tripletex: " & e.LastErrorMessage)
        End If
    End Function

    ''' <summary>
    ''' Systima path: the refresh token is used to log in and a company is chosen. Rows are then
    ''' built into one Systima.Vouchers batch, which a single PostVouchers call sends at the end.
    ''' </summary>
    Private Shared Function SendToSystima(ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, ByVal refreshToken As String) As String
        Dim s As New Systima
        ' Connect returns Nothing when login fails and an empty string when there are no tokens.
        ' Any other value is handed to Setup.UpdateAccountingJournalUsername.
        Dim AccessToken As String = s.Connect(refreshToken)
        If AccessToken Is Nothing Then
            'Error in login
            Throw New ComponentModel.WarningException("Kunne ikke koble til Systima (" & s.LastErrorMessage & ")")
        Else
            If AccessToken = String.Empty Then
                'Ingen tokens
            Else
                'Logged in - store username and refreshtoken for later use
                Setup.UpdateAccountingJournalUsername(AccessToken)
            End If
            ' A single company is used as is. With several, the company whose organisation number
            ' equals the setup's CompanyNo after both pass through GetOnlyDigits is used. An empty
            ' list is an error.
            Dim cs As List(Of Systima.Company) = s.GetCompanies
            'Make sure company slug is set to the company owner
            If cs.Count = 1 Then
                'One company - use this
                s.SetCompanySlug(cs(0).id)
            ElseIf cs.Count > 1 Then
                'Multiple companies - match org.no
                Dim _S As New Setup
                ' Found starts False and is set only on a match, so the first matching company in
                ' the list wins.
                Dim Found As Boolean
                For Each c As Systima.Company In cs
                    If UBL.GetOnlyDigits(c.organizationNumber) = UBL.GetOnlyDigits(_S.CompanyNo) Then
                        s.SetCompanySlug(c.id)
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    Throw New ComponentModel.WarningException($"Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({UBL.GetOnlyDigits(_S.CompanyNo)})")
                End If
            Else
                'No access
                Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
            End If
            Dim vs As New Systima.Vouchers
            Dim VoucherNo As Integer = -1
            Dim v As New Systima.Voucher
            For Each r As Voucher In vouchers
                ' Rows are kept when VatCode is at least 0 and Amount, rounded to cents, is not
                ' zero. Grouping by VoucherNo works as in the Tripletex path, so the rows of one
                ' voucher must be adjacent.
                If r.VatCode >= 0 AndAlso Math.Round(r.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                    If r.VoucherNo <> VoucherNo Then
                        VoucherNo = r.VoucherNo
                        v = New Systima.Voucher
                        v.voucherNumber = r.VoucherNo
                        vs.vouchers.Add(v)
                    End If

                    Dim l As New Systima.VoucherLine
                    v.lines.Add(l)
                    l.accountNumber = r.Account
                    l.date = r.VoucherDate
                    ' Each line description ends with the voucher number, for example "Salg
                    ' (B345)".
                    l.description = $"{r.Description} (B{r.VoucherNo})"
                    ' Sums are sent as whole hundredths, so 199.99 becomes 19999, and negative
                    ' amounts stay negative.
                    l.sum = Convert.ToInt64(r.BrtoAmount * 100)
                    ' For customer rows, a lookup result of Nothing means the customer is missing.
                    ' It is created from r.Customer when that has a positive ID, and any failure
                    ' stops the send before PostVouchers runs.
                    If r.AccountType = AccountTypeEnum.Customer Then
                        'Customer
                        If s.GetCustomerAccountCode(r.Account) = Nothing Then
                            'Create customer
                            If r.Customer IsNot Nothing AndAlso r.Customer.ID > 0 Then
                                'Create cust
                                If Not s.CreateCustomer(r.Customer) Then
                                    'Error with customer
                                    Throw New ComponentModel.WarningException($"Kunde {r.Account} ble forsøkt opprettet i Systima, men feilet.")
                                End If
                            Else
                                'WebJournal has no voucherdetails updated with customer info
                                Throw New ComponentModel.WarningException($"Kunde {r.Account} mangler i Systima og Galderel hadde ikke informasjon for å opprette den.")
                            End If
                        End If
                        ' Customer lines post to account 1500 with the customer number as
                        ' sub-account, so customer 10234 becomes "1500:10234".
                        ' GetCustomerAccountCode serves only as an existence check.
                        l.accountNumber = "1500:" & l.accountNumber
                    End If
                    'VAT
                    Dim VatCode As Integer = -1
                    ' VatCode stays -1 when no VAT type applies. Code 0 on a Sales row maps to the
                    ' parsed FreeVatCode, or to 5 for accounts from 3000 up. Other code-0 rows,
                    ' and Sales accounts below 3000 without a free code, get none.
                    If r.VatCode = -1 Then
                        'No vat calculation ever done! BrtoAmount is to be ignored!
                    ElseIf r.VatCode = 0 Then
                        'Free vat
                        If r.AccountType = AccountTypeEnum.Sales Then
                            'Get vat

                            If String.IsNullOrEmpty(r.FreeVatCode) Then
                                'MVA 0%
                                'Generer mva-fri konto (3 für 0, 5 til 25, 1 for 15 i Tripletex system)
                                If r.Account < 3000 Then
                                    'Ingen mva
                                Else
                                    VatCode = 5
                                End If
                            Else
                                ' A FreeVatCode that is not a whole number stops the send. "0"
                                ' parses to 0, which still passes the check at the end and
                                ' requests a VAT id.
                                If Int32.TryParse(r.FreeVatCode, VatCode) Then
                                Else
                                    Throw New ComponentModel.WarningException($"Fri mva kode {r.FreeVatCode} kan ikke konverteres til ett tall")
                                End If
                            End If
                        End If
                    Else
                        If PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode <> String.Empty Then
                            If Int32.TryParse(PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode, VatCode) Then
                            Else
                                Throw New ComponentModel.WarningException($"Mva kode {PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode} kan ikke konverteres til ett tall")
                            End If
                        Else
                            ' Same percentage mapping as the Tripletex path: 6 to 14 inclusive
                            ' gives 33, above 14 up to 20 gives 31, and anything else gives 3.
                            Select Case PELLANOR.Cache(Of Vat).GetID(r.VatCode).Percentage
                                Case 6 To 14
                                    VatCode = 33
                                Case 14 To 20
                                    VatCode = 31
                                Case Else
                                    VatCode = 3
                            End Select
                        End If
                    End If
                    ' Only codes of 0 or more are looked up, and GetVatId takes the code as text.
                    If VatCode > -1 Then
                        l.vatId = s.GetVatId(VatCode.ToString)
                    End If
                End If
            Next
            ' The whole batch goes in one call after every row is built, so an exception while
            ' building sends nothing.
            s.PostVouchers(vs)
        End If
    End Function
    ''' <summary>
    ''' Fiken path: works like the Systima path, but the chosen company must have API access. All
    ''' rows become journal entries inside one GeneralJournalEntryRequest, which is posted at the
    ''' end.
    ''' </summary>
    Private Shared Function SendToFiken(ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, ByVal refreshToken As String) As String
        Dim f As New Fiken
        ' Connect results have the same meaning as in the Systima path: Nothing for failed login,
        ' empty for no tokens, and anything else is stored via Setup.
        Dim AccessToken As String = f.Connect(refreshToken)
        If AccessToken Is Nothing Then
            'Error in login
            Throw New ComponentModel.WarningException("Kunne ikke koble til Fiken (" & f.LastErrorMessage & ")")
        Else
            If AccessToken = String.Empty Then
                'Ingen tokens
            Else
                'Logged in - store username and refreshtoken for later use
                Setup.UpdateAccountingJournalUsername(AccessToken)
            End If
            ' Company choice follows the Systima rules, but a single company without API access
            ' also stops the send, with instructions for enabling the module.
            Dim cs As List(Of Fiken.Company) = f.GetCompanies
            'Make sure company slug is set to the company owner
            If cs.Count = 1 Then
                'One company - use this
                If cs(0).hasApiAccess Then
                    f.SetCompanySlug(cs(0).slug)
                Else
                    Throw New ComponentModel.WarningException($"API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
                End If
            ElseIf cs.Count > 1 Then
                'Multiple companies - match org.no
                Dim _S As New Setup
                Dim Found As Boolean
                For Each c As Fiken.Company In cs
                    If UBL.GetOnlyDigits(c.organizationNumber) = UBL.GetOnlyDigits(_S.CompanyNo) Then
                        ' A matching company without API access stops the send at once, and no
                        ' further companies are tried.
                        If c.hasApiAccess Then
                            f.SetCompanySlug(c.slug)
                        Else
                            Throw New ComponentModel.WarningException($"API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
                        End If
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    Throw New ComponentModel.WarningException($"Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({UBL.GetOnlyDigits(_S.CompanyNo)})")
                End If
            Else
                'No access
                Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
            End If
            Dim vs As New Fiken.GeneralJournalEntryRequest
            ' The request description comes from the first row's origin alone, for example
            ' "Fakturajournal 12". An empty vouchers list fails here on index 0, after login and
            ' company choice but before anything is sent.
            Select Case vouchers(0).VoucherOrigin
                Case VoucherOriginEnum.CashJournal
                    vs.description = "Kassejournal " & JournalNo
                Case VoucherOriginEnum.InvoiceJournal
                    vs.description = "Fakturajournal " & JournalNo
                Case VoucherOriginEnum.WebJournal
                    vs.description = "Webjournal " & JournalNo
            End Select
            Dim VoucherNo As Integer = -1
            Dim v As New Fiken.JournalEntry
            For Each r As Voucher In vouchers
                If r.VatCode >= 0 AndAlso Math.Round(r.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                    If r.VoucherNo <> VoucherNo Then
                        VoucherNo = r.VoucherNo
                        v = New Fiken.JournalEntry
                        ' Each entry's date is sent as yyyy-MM-dd text, and its description is "B"
                        ' followed by the voucher number.
                        v.date = r.VoucherDate.ToString("yyyy-MM-dd")
                        v.description = "B" & r.VoucherNo
                        vs.journalEntries.Add(v)
                    End If
                    Dim l As New Fiken.JournalEntryLine
                    v.lines.Add(l)
                    Dim ac As String
                    ' Nine-digit accounts are split into a 4-digit account and a 5-digit
                    ' sub-account, so 150012345 becomes "1500:12345". This test runs before the
                    ' customer check, so a nine-digit customer number skips the customer lookup.
                    If r.Account >= 100000000 AndAlso r.Account <= 999999999 Then
                        'Subaccount - add semicolon
                        ac = r.Account.ToString.Substring(0, 4) & ":" & r.Account.ToString.Substring(4, 5)
                    ElseIf r.AccountType = AccountTypeEnum.Customer Then
                        'create customer
                        ac = f.GetCustomerAccountCode(r.Account)
                        ' A blank code means the customer is missing. After creation the code is
                        ' fetched again and a blank result stops the send, since CreateCustomer's
                        ' own result is not checked.
                        If String.IsNullOrWhiteSpace(ac) Then
                            If r.Customer IsNot Nothing AndAlso r.Customer.ID > 0 Then
                                'Create cust
                                f.CreateCustomer(r.Customer)
                                ac = f.GetCustomerAccountCode(r.Account)
                                If String.IsNullOrWhiteSpace(ac) Then
                                    'Error with customer
                                    Throw New ComponentModel.WarningException($"Kunde med medlemsnr {r.Account} ble forsøkt opprettet i Fiken, men feilet ved henting av konto.")
                                End If
                            Else
                                'WebJournal has no voucherdetails updated with customer info
                                Throw New ComponentModel.WarningException($"Kunde med medlemsnr {r.Account} mangler i Fiken.")
                            End If
                        End If
                    Else
                        ' Other accounts are sent as their plain number converted to text.
                        ac = r.Account
                    End If
                    'VAT
                    Dim VatCode As Integer = -1
                    ' VAT selection repeats the Systima rules: -1 means no VAT type, code 0 is
                    ' resolved only for Sales rows, and other codes come from the cached VAT
                    ' entry.
                    If r.VatCode = -1 Then
                        'No vat calculation ever done! BrtoAmount is to be ignored!
                    ElseIf r.VatCode = 0 Then
                        'Free vat
                        If r.AccountType = AccountTypeEnum.Sales Then
                            'Get vat

                            If String.IsNullOrEmpty(r.FreeVatCode) Then
                                'MVA 0%
                                'Generer mva-fri konto (3 für 0, 5 til 25, 1 for 15 i Tripletex system)
                                If r.Account < 3000 Then
                                    'No vatcode
                                Else
                                    VatCode = 5
                                End If
                            Else
                                If Int32.TryParse(r.FreeVatCode, VatCode) Then
                                Else
                                    Throw New ComponentModel.WarningException($"Fri mva kode {r.FreeVatCode} kan ikke konverteres til ett tall")
                                End If
                            End If
                        End If
                    Else
                        If PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode <> String.Empty Then
                            If Int32.TryParse(PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode, VatCode) Then
                            Else
                                Throw New ComponentModel.WarningException($"Mva kode {PELLANOR.Cache(Of Vat).GetID(r.VatCode).ExternalVatCode} kan ikke konverteres til ett tall")
                            End If
                        Else
                            Select Case PELLANOR.Cache(Of Vat).GetID(r.VatCode).Percentage
                                Case 6 To 14
                                    VatCode = 33
                                Case 14 To 20
                                    VatCode = 31
                                Case Else
                                    VatCode = 3
                            End Select
                        End If
                    End If
                    ' Every line is written on the credit side, with the account and any VAT code
                    ' set as credit fields.
                    l.creditAccount = ac
                    ' Unlike the Systima path, a code of 0 is not sent, so a FreeVatCode of "0"
                    ' leaves the line without a VAT code.
                    If VatCode > 0 Then
                        l.creditVatCode = VatCode
                    End If
                    ' The amount is negated and converted to hundredths: a BrtoAmount of 250.00 is
                    ' sent as -25000, and -40.50 is sent as 4050.
                    l.amount = Convert.ToInt64(-r.BrtoAmount * 100)
                End If
            Next
            ' One call sends the whole request, so an exception while building rows sends no
            ' entries at all.
            f.PostVouchers(vs)
        End If
    End Function

End Class
