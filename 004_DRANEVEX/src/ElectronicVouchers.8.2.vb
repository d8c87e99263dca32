' Converts a list of Voucher records into journal entries for three external accounting services,
' each reached through its own client class (Tripletex, Fiken, UniMicro). Each sender follows the
' same path: connect, resolve or create the accounts, customers, projects and departments the
' lines refer to, map the internal VAT code to the service's VAT code, then post. The VAT mapping
' reads Cache(Of Vat) for a code's external code or its percentage, and the Fiken and UniMicro
' senders read Setup for the company number and store a refreshed login value back into it.
' Problems that stop a send are raised as ComponentModel.WarningException with Norwegian text, so
' nothing is posted from that point on.
Imports PELLANOR

Partial Public Class ElectronicVouchers


   ''' <summary>
   ''' Lines sharing a VoucherNo are grouped into one Tripletex.Voucher only while they arrive next
   ''' to each other, so the list must be ordered by voucher number; for example, numbers 5, 5, 6, 5
   ''' produce three vouchers, not two. The vouchers are built in full first and posted one at a
   ''' time at the end, so a lookup failure throws before anything is uploaded. Each voucher's
   ''' postings carry 1-based row numbers.
   ''' </summary>
   Private Shared Function SendToTripletex(ByVal FileName As String, ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, ByVal employeeToken As String, ByVal queryParameters As String) As String

      Dim client As New Tripletex

      ' Connect returns False when login fails, and control goes to the Else branch, which throws
      ' with the client's LastErrorMessage.
      If client.Connect(employeeToken) Then

         'Make sure customers and projects are created
         client.GetAccountId(1500)
         ' Ids for each account, project and department are requested once up front, before any
         ' posting is built, so the build loop below asks for ids that have already been
         ' requested. Customer lines are skipped here because their account is a customer number;
         ' they resolve through account 1500 and GetCustomerId instead.
         For Each Voucher In vouchers
            If Voucher.AccountType <> AccountTypeEnum.Customer Then
               client.GetAccountId(Voucher.Account)
            End If

            If Voucher.Project > 0 Then
               client.GetProjectId(Voucher.Project)
            End If

            If Voucher.Department > 0 Then
               client.GetDepartmentId(Voucher.Department)
            End If
         Next

         ' -1 never matches a real voucher number, so the first counted line always starts a new
         ' voucher.
         Dim voucherNo As Integer = -1
         Dim voucherLines As New List(Of Tripletex.Voucher)
         Dim voucherLine As Tripletex.Voucher

         For Each Voucher In vouchers

            ' Lines with a negative VatCode are left out, as are lines whose gross amount rounds
            ' to zero at two decimals; for example, 0.004 rounds to 0.00 and is dropped.
            If Voucher.VatCode >= 0 AndAlso Decimal.Round(Voucher.BrtoAmount, 2, MidpointRounding.AwayFromZero) <> 0 Then

               ' A change in VoucherNo starts a new Tripletex.Voucher; voucherLine then keeps
               ' pointing at it, so the following lines with the same number are added to its
               ' postings.
               If Voucher.VoucherNo <> voucherNo Then
                  voucherNo = Voucher.VoucherNo

                  voucherLine = New Tripletex.Voucher
                  voucherLine.date = Voucher.VoucherDate
                  ' The description shows the journal type, the journal number and the voucher
                  ' number; for example, cash journal 12, voucher 345 gives "Kassejournal 12
                  ' (B345)". An origin outside these three cases leaves the description unset.
                  Select Case Voucher.VoucherOrigin
                     Case VoucherOriginEnum.CashJournal : voucherLine.description = "Kassejournal " & JournalNo & " (B" & Voucher.VoucherNo & ")"
                     Case VoucherOriginEnum.InvoiceJournal : voucherLine.description = "Fakturajournal " & JournalNo & " (B" & Voucher.VoucherNo & ")"
                     Case VoucherOriginEnum.WebJournal : voucherLine.description = "Webjournal " & JournalNo & " (B" & Voucher.VoucherNo & ")"
                  End Select
                  voucherLine.year = Voucher.VoucherDate.Year
                  voucherLines.Add(voucherLine)

               End If

               ' The posting goes into the current voucher before its fields are filled in, so its
               ' row number below counts the posting itself.
               Dim Posting As New Tripletex.Posting
               voucherLine.postings.Add(Posting)

               ' Customer lines post to account 1500 and link the customer. A negative customer id
               ' is a lookup error, zero means not found, and in the zero case the customer is
               ' created only if the voucher carries a Customer with a positive ID.
               If Voucher.AccountType = AccountTypeEnum.Customer Then
                  Posting.account.id = client.GetAccountId(1500)

                  Dim customerId As Integer = client.GetCustomerId(Voucher.Account, False)
                  If customerId < 0 Then
                     Throw New ComponentModel.WarningException("Feil ved søk på kunde: " & client.LastErrorMessage)
                  ElseIf customerId = 0 Then
                     If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
                        customerId = client.PostCustomer(Voucher.Customer)
                        If customerId < 0 Then
                           Throw New ComponentModel.WarningException(String.Format("Feil ved opprettelse av kunde {0}: {1}", Voucher.Customer.CustomerNo, client.LastErrorMessage))
                        End If
                     Else
                        Throw New ComponentModel.WarningException(String.Format("Kundenummer {0} mangler i Tripletex.", Voucher.Account))
                     End If
                  End If
                  Posting.customer = New Tripletex.CustomerSupplier()
                  Posting.customer.id = customerId

                  ' Only invoice-journal lines carry an invoice number, and it is the voucher
                  ' number.
                  If Voucher.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
                     Posting.invoiceNumber = Voucher.VoucherNo
                  End If
               Else
                  Posting.account.id = client.GetAccountId(Voucher.Account)
               End If
               ' The gross amount is rounded away from zero at two decimals and used for both the
               ' amount and the currency amount; for example, 12.345 becomes 12.35.
               Posting.amountGross = Decimal.Round(Voucher.BrtoAmount, 2, MidpointRounding.AwayFromZero)
               Posting.amountGrossCurrency = Decimal.Round(Voucher.BrtoAmount, 2, MidpointRounding.AwayFromZero)
               Posting.date = Voucher.VoucherDate
               Posting.description = Voucher.Description
               ' VatCode 0 gets a VAT type only when AccountType is 0. With no free VAT code,
               ' accounts below 3000 get code "0" and the rest get "5"; for example, account 2400
               ' gets "0" and 3000 gets "5". Other account types with VatCode 0 are sent without a
               ' VAT type.
               If Voucher.VatCode = 0 Then
                  If Voucher.AccountType = 0 Then
                     If String.IsNullOrEmpty(Voucher.FreeVatCode) Then
                        Posting.vatType = New Tripletex.VatType
                        If Voucher.Account < 3000 Then
                           Posting.vatType.id = client.GetVatId("0")
                        Else
                           Posting.vatType.id = client.GetVatId("5")
                        End If
                     Else
                        Posting.vatType = New Tripletex.VatType
                        Posting.vatType.id = client.GetVatId(Voucher.FreeVatCode)
                     End If
                  End If
               Else
                  Posting.vatType = New Tripletex.VatType
                  ' A non-zero VatCode uses the external code stored for it in Cache(Of Vat).
                  ' Without one, the percentage picks the code, and the first range is tested
                  ' first, so exactly 14 gives "33", 15 gives "31", and 25 or 0 gives "3".
                  If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                     Posting.vatType.id = client.GetVatId(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                  Else
                     'No vat-code on standard vat-codes in Triplettex, try to find on percentage instead
                     Dim Percentage As Decimal = Cache(Of Vat).GetID(Voucher.VatCode).Percentage
                     If Percentage >= 6 AndAlso Percentage <= 14 Then
                        'antages å være matservering (inkl alkohol)
                        Posting.vatType.id = client.GetVatId("33")
                     ElseIf Percentage >= 14 AndAlso Percentage <= 20 Then
                        'antages å være matservering 
                        Posting.vatType.id = client.GetVatId("31")
                     Else
                        Posting.vatType.id = client.GetVatId("3")
                     End If
                  End If
               End If
               ' Project and department ids are only set for positive numbers; zero or negative
               ' values leave the posting without these dimensions.
               If Voucher.Project > 0 Then
                  Posting.project = New Tripletex.Project()
                  Posting.project.id = client.GetProjectId(Voucher.Project)
               End If
               If Voucher.Department > 0 Then
                  Posting.department = New Tripletex.Department
                  Posting.department.id = client.GetDepartmentId(Voucher.Department)
               End If
               ' The count already includes this posting, so the first posting of a voucher gets
               ' row 1, the second row 2, and so on.
               Posting.row = voucherLine.postings.Count

            End If

         Next

         ' queryParameters is parsed as key=value pairs separated by "&". Keys and values are
         ' trimmed, a key with no "=" gets an empty value, and a repeated key has its values
         ' joined with commas; for example, "a=1&a=2" gives a = "1,2". A repeated key with no
         ' value leaves the stored value as it was.
         Dim voucherOptions As New Dictionary(Of String, String)

         Dim sendToLedgerSpecified As Boolean = False
         If Not String.IsNullOrEmpty(queryParameters) Then
            For Each str As String In queryParameters.Split("&"c)
               Dim KeyValue As String() = str.Split("="c)

               If Not String.IsNullOrWhiteSpace(KeyValue(0)) Then
                  ' Only this key is matched without regard to case; any spelling is rewritten to
                  ' "sendToLedger" so it becomes the option the API uses and its presence is
                  ' recorded.
                  If KeyValue(0).Trim().ToLower() = "sendtoledger" Then
                     sendToLedgerSpecified = True
                     KeyValue(0) = "sendToLedger"
                  End If

                  'Replace with sendToLedger to use actual option in Tripletex
                  If voucherOptions.ContainsKey(KeyValue(0).Trim()) Then
                     If KeyValue.Count > 1 Then
                        voucherOptions(KeyValue(0).Trim()) &= "," & KeyValue(1)
                     End If
                  Else
                     If KeyValue.Count > 1 Then
                        voucherOptions.Add(KeyValue(0).Trim(), KeyValue(1).Trim())
                     Else
                        voucherOptions.Add(KeyValue(0).Trim(), String.Empty)
                     End If
                  End If

               End If
            Next
         End If
         ' If the caller gave no sendToLedger option, "false" is added as the default.
         If Not sendToLedgerSpecified Then
            voucherOptions.Add("sendToLedger", "false")
         End If

         'Send to API servers
         For iRow As Integer = 0 To voucherLines.Count - 1
            If client.PostVoucher(voucherLines(iRow), voucherOptions) = -1 Then
               If iRow = 0 Then
                  Throw New Exception(String.Format("Opplasting av bilag {0} feilet." & vbCrLf & client.LastErrorMessage, voucherLines(iRow).description))
               Else
                  Throw New Exception(String.Format("Opplasting av bilag {0} feilet. NB! Husk å fjerne bilagene som ble lastet opp til Tripletex før feilen kom." & vbCrLf & client.LastErrorMessage, voucherLines(iRow).description))
               End If
            End If
         Next

      Else
         Throw New ComponentModel.WarningException("Kunne ikke logge inn på Tripletex: " & client.LastErrorMessage)
      End If

   End Function


   ''' <summary>
   ''' All counted lines go into one GeneralJournalEntryRequest. Its description comes from the
   ''' first voucher's origin, so the list must not be empty, because vouchers(0) throws otherwise.
   ''' Lines are grouped into journal entries by adjacent VoucherNo, in the same way as the
   ''' Tripletex sender. Amounts are sent as whole øre, and the sign is flipped so that each line is
   ''' expressed as a credit.
   ''' </summary>
   Private Shared Function SendToFiken(vouchers As List(Of Voucher), JournalNo As Integer, refreshToken As String) As String

      Dim client As New Fiken()
      ' Connect returns Nothing on failure. A non-empty result is stored through
      ' Setup.UpdateAccountingJournalUsername so the next connection can use it, and an empty
      ' result leaves the stored value unchanged.
      Dim accessToken As String = client.Connect(refreshToken)
      If accessToken Is Nothing Then
         Throw New ComponentModel.WarningException("Kunne ikke koble til Fiken (" & client.LastErrorMessage & ")")
      Else
         If accessToken <> String.Empty Then
            Setup.UpdateAccountingJournalUsername(accessToken)
         End If
      End If

      Dim companies As List(Of Fiken.Company) = client.GetCompanies()
      ' With exactly one company that company is used without checking its organisation number.
      ' With several, the first one whose digits-only organisation number equals the digits of
      ' Setup's CompanyNo is chosen; for example, "987 654 321" matches "987654321". In both cases
      ' the chosen company must have API access.
      If companies.Count = 1 Then
         If Not companies(0).hasApiAccess Then
            Throw New ComponentModel.WarningException("API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
         End If
         client.SetCompanySlug(companies(0).slug)

      ElseIf companies.Count > 1 Then
         Dim currentSetup As New Setup
         Dim companyFound As Boolean = False
         For Each company As Fiken.Company In companies
            If UBL.GetOnlyDigits(company.organizationNumber) = UBL.GetOnlyDigits(currentSetup.CompanyNo) Then

               If Not company.hasApiAccess Then
                  Throw New ComponentModel.WarningException("API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
               End If

               client.SetCompanySlug(company.slug)
               companyFound = True
               Exit For
            End If
         Next

         If Not companyFound Then
            Throw New ComponentModel.WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({0})", UBL.GetOnlyDigits(currentSetup.CompanyNo)))
         End If
      Else
         Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
      End If

      Dim entryRequest As New Fiken.GeneralJournalEntryRequest()
      Select Case vouchers(0).VoucherOrigin
         Case VoucherOriginEnum.CashJournal : entryRequest.description = "Kassejournal " & JournalNo
         Case VoucherOriginEnum.InvoiceJournal : entryRequest.description = "Fakturajournal " & JournalNo
         Case VoucherOriginEnum.WebJournal : entryRequest.description = "Webjournal " & JournalNo
      End Select

      Dim voucherNo As Integer = -1
      Dim journalEntry As New Fiken.JournalEntry


      For Each Voucher In vouchers

         ' Lines with a negative VatCode, or whose Amount rounds to zero at two decimals, are left
         ' out. The amount actually sent is taken from BrtoAmount further down.
         If Voucher.VatCode >= 0 AndAlso Decimal.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

            If Voucher.VoucherNo <> voucherNo Then
               voucherNo = Voucher.VoucherNo

               journalEntry = New Fiken.JournalEntry
               journalEntry.date = Voucher.VoucherDate.ToString("yyyy-MM-dd")
               journalEntry.description = "B" & Voucher.VoucherNo
               entryRequest.journalEntries.Add(journalEntry)

            End If

            Dim lineRequest As New Fiken.JournalEntryLine()
            journalEntry.lines.Add(lineRequest)

            Dim creditAccount As String
            ' A nine-digit account is split after its fourth digit into "account:sub-account"; for
            ' example, 150012345 becomes "1500:12345". This test comes before the customer check,
            ' so a nine-digit customer number is sent this way and no customer lookup is made.
            If Voucher.Account >= 100000000 AndAlso Voucher.Account <= 999999999 Then
               creditAccount = Voucher.Account.ToString().Substring(0, 4) & ":" & Voucher.Account.ToString().Substring(4, 5)
            ElseIf Voucher.AccountType = AccountTypeEnum.Customer Then
               ' A customer's account code is looked up by customer number. If none is found, the
               ' customer is created when the voucher carries a Customer with a positive ID, and
               ' the code is then looked up a second time; a second miss throws.
               creditAccount = client.GetCustomerAccountCode(Voucher.Account)
               If String.IsNullOrWhiteSpace(creditAccount) Then
                  If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
                     client.CreateCustomer(Voucher.Customer)
                     creditAccount = client.GetCustomerAccountCode(Voucher.Account)
                     If String.IsNullOrWhiteSpace(creditAccount) Then
                        Throw New ComponentModel.WarningException(String.Format("Kunde med medlemsnr {0} ble forsøkt opprettet i Fiken, men feilet ved henting av konto.", Voucher.Account))
                     End If
                  Else
                     Throw New ComponentModel.WarningException(String.Format("Kunde med medlemsnr {0} mangler i Fiken.", Voucher.Account))
                  End If
               End If
            Else
               creditAccount = Voucher.Account
            End If

            ' -1 means "no VAT code", and only values above 0 are set on the line. So an account
            ' below 3000 with VatCode 0 and no free code is sent without a VAT code, and so is a
            ' free code of "0".
            Dim creditVatCode As Integer = -1
            If Voucher.VatCode <> -1 Then
               If Voucher.VatCode = 0 Then
                  If Voucher.AccountType = 0 Then
                     'Korriger for ikke moms-bokførte resultat- eller balansekontoer
                     If String.IsNullOrEmpty(Voucher.FreeVatCode) Then
                        If Voucher.Account >= 3000 Then
                           creditVatCode = 5
                        End If
                     Else
                        ' Free VAT codes, and the external codes further down, must parse as
                        ' integers; for example, "5" becomes 5 and "5a" throws.
                        If Not Integer.TryParse(Voucher.FreeVatCode, creditVatCode) Then
                           Throw New ComponentModel.WarningException(String.Format("Fri mva kode {0} kan ikke konverteres til ett tall", Voucher.FreeVatCode))
                        End If
                     End If
                  End If
               Else
                  'Standard vat-code
                  If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                     If Not Integer.TryParse(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode, creditVatCode) Then
                        Throw New ComponentModel.WarningException(String.Format("Mva kode {0} kan ikke konverteres til ett tall", Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode))
                     End If
                  Else
                     'No vat-code on standard vat-codes in Fiken, try to find on percentage instead
                     Dim Percentage As Decimal = Cache(Of Vat).GetID(Voucher.VatCode).Percentage
                     ' The percentage ranges are the same as in the Tripletex sender: exactly 14
                     ' gives 33, 15 gives 31, and anything outside 6 to 20 gives 3.
                     If Percentage >= 6 AndAlso Percentage <= 14 Then
                        'antages å være matservering (inkl alkohol)
                        creditVatCode = 33
                     ElseIf Percentage >= 14 AndAlso Percentage <= 20 Then
                        'antages å være matservering 
                        creditVatCode = 31
                     Else
                        creditVatCode = 3
                     End If
                  End If
               End If
            End If

            lineRequest.creditAccount = creditAccount
            If creditVatCode > 0 Then lineRequest.creditVatCode = creditVatCode
            ' Convert.ToInt64 rounds to the nearest whole number with ties going to the even
            ' value; for example, a gross amount of 125.50 becomes -12550 øre.
            lineRequest.amount = Convert.ToInt64(-Voucher.BrtoAmount * 100) 'ØREBELØP!

         End If

      Next

      'Request posting
      client.PostVouchers(entryRequest)

   End Function


#Region "Uni Micro"

   ''' <summary>
   ''' Unlike the other senders, every counted line becomes a draft line in a single VoucherEntry;
   ''' the voucher number appears only in each line's description and, where relevant, as its
   ''' invoice number. Each lookup result is checked in the same way: a negative id is an error from
   ''' the service, and zero means not found. The posting action defaults from Setup.PostVat unless
   ''' the caller passes one.
   ''' </summary>
   Private Shared Function SendToUniMicro(ByVal FileName As String, ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, ByVal Username As String, ByVal Password As String, ByVal queryParameters As String) As String

      Dim client As New UniMicro
      ' Connect returns Nothing on failure. A non-empty result is saved to Setup, in the same way
      ' as the Fiken token.
      Dim accountingJournalUsername As String = client.Connect(Username)
      If accountingJournalUsername Is Nothing Then
         Throw New ComponentModel.WarningException("Kunne ikke koble til Uni Economy (" & client.LastErrorMessage & ")")
      Else
         If accountingJournalUsername <> String.Empty Then
            Setup.UpdateAccountingJournalUsername(accountingJournalUsername)
         End If
      End If

      Dim currentSetup As New Setup

      'Velg firma
      Dim companies As List(Of UniMicro.Company) = client.GetCompanies()
      ' A Nothing list means the lookup itself failed. One company is used as it is, and with
      ' several the organisation number is matched by digits only, as in the Fiken sender.
      If companies Is Nothing Then
         Throw New ComponentModel.WarningException("Fant ingen firmaer å koble til (" & client.LastErrorMessage & ")")
      ElseIf companies.Count = 1 Then
         client.SetCompanyKey(companies(0).Key)
      ElseIf companies.Count > 1 Then
         Dim companyFound As Boolean = False
         For Each company As UniMicro.Company In companies
            If UBL.GetOnlyDigits(company.OrganizationNumber) = UBL.GetOnlyDigits(currentSetup.CompanyNo) Then
               client.SetCompanyKey(company.Key)
               companyFound = True
               Exit For
            End If
         Next

         If Not companyFound Then
            Throw New ComponentModel.WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({0})", UBL.GetOnlyDigits(currentSetup.CompanyNo)))
         End If
      Else
         Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
      End If

      ' The journal description comes from the first voucher's origin, so an empty list throws
      ' here. The same description is also repeated on every line.
      Dim journalEntry As New UniMicro.VoucherEntry
      Select Case vouchers(0).VoucherOrigin
         Case VoucherOriginEnum.CashJournal : journalEntry.Description = "Kassejournal " & JournalNo
         Case VoucherOriginEnum.InvoiceJournal : journalEntry.Description = "Fakturajournal " & JournalNo
         Case VoucherOriginEnum.WebJournal : journalEntry.Description = "Webjournal " & JournalNo
      End Select


      For Each Voucher In vouchers

         If Voucher.VatCode >= 0 AndAlso Decimal.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

            'Postering
            Dim draftLine As New UniMicro.DraftLine()
            ' The customer lookup returns a negative value on error and zero when the customer
            ' does not exist. A missing customer is created from the voucher's Customer name,
            ' organisation number and mailing address, but only when that Customer has a positive
            ' ID.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
               'Si kundekonto/medlemsnr
               Dim customerId As Long = client.GetCustomerId(Voucher.Account)
               If customerId < 0 Then
                  Throw New ComponentModel.WarningException("Kunne ikke hente kunde i Uni Economy: " & client.LastErrorMessage)
               ElseIf customerId = 0 Then
                  'Kunden fins ikke, opprett
                  If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
                     Dim uniCustomer As New UniMicro.Customer()
                     uniCustomer.CustomerNumber = Voucher.Customer.CustomerNo
                     uniCustomer.OrgNumber = Voucher.Customer.CompanyNo
                     uniCustomer.Info = New UniMicro.BusinessRelation()
                     uniCustomer.Info.Name = Voucher.Customer.Name
                     uniCustomer.Info.InvoiceAddress = New UniMicro.Address()
                     uniCustomer.Info.InvoiceAddress.AddressLine1 = Voucher.Customer.MailingAddress
                     uniCustomer.Info.InvoiceAddress.PostalCode = Voucher.Customer.MailingZip
                     uniCustomer.Info.InvoiceAddress.City = Voucher.Customer.MailingCity
                     customerId = client.CreateCustomer(uniCustomer).ID.Value
                  Else
                     Throw New ComponentModel.WarningException(String.Format("Kundenummer {0} mangler i Uni Economy.", Voucher.Account))
                  End If
               End If
               draftLine.AccountId = client.GetAccountIdForCustomer(customerId)
            Else
               'Si kontonummer
               draftLine.AccountId = client.GetAccountId(Voucher.Account)
            End If

            ' This check covers both the customer account and the ledger account: zero means the
            ' account was not found, and a negative value means the service returned an error.
            If draftLine.AccountId = 0 Then
               Throw New ComponentModel.WarningException("Mangler konto " & Voucher.Account & ": " & client.LastErrorMessage)
            ElseIf draftLine.AccountId < 0 Then
               Throw New ComponentModel.WarningException("Feilmelding ved søk på konto i Uni Economy: " & client.LastErrorMessage)
            End If
            ' The gross amount is rounded away from zero at two decimals and sent as it is,
            ' without the sign change used by the Fiken sender.
            draftLine.Amount = Decimal.Round(Voucher.BrtoAmount, 2, MidpointRounding.AwayFromZero)
            draftLine.Description = journalEntry.Description & " (B" & Voucher.VoucherNo & ")"
            draftLine.FinancialDate = Voucher.VoucherDate.ToString("yyyy-MM-dd")
            ' Invoice number and due date are set only when the voucher has a due date. Invoices
            ' paid in cash use their own InvoiceNo, and all other vouchers use VoucherNo.
            If Voucher.DueDate IsNot Nothing Then
               If Voucher.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
                  draftLine.InvoiceNumber = Voucher.InvoiceNo
               Else
                  draftLine.InvoiceNumber = Voucher.VoucherNo
               End If
               draftLine.DueDate = Voucher.DueDate.Value.ToString("yyyy-MM-dd")
            End If
            If Not String.IsNullOrWhiteSpace(Voucher.KidCode) Then
               draftLine.PaymentID = Voucher.KidCode
            End If

            'Korriger for ikke moms-bokførte resultat- eller balansekontoer
            If Voucher.VatCode = 0 Then
               ' VatCode 0 gets a VAT type only when AccountType is 0. With no free code, "5" is
               ' used for every account number, and the free code is used when one is given. A VAT
               ' id of zero or below stops the send.
               If Voucher.AccountType = 0 Then
                  If String.IsNullOrEmpty(Voucher.FreeVatCode) Then
                     draftLine.VatTypeID = client.GetVatId("5")
                     If draftLine.VatTypeID = 0 Then
                        Throw New ComponentModel.WarningException("Fri mva kode ikke angitt. Benytter standard. Feil ved søk på mva kode i Uni Economy: " & client.LastErrorMessage)
                     ElseIf draftLine.VatTypeID < 0 Then
                        Throw New ComponentModel.WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & client.LastErrorMessage)
                     End If
                  Else
                     draftLine.VatTypeID = client.GetVatId(Voucher.FreeVatCode)
                     If draftLine.VatTypeID = 0 Then
                        Throw New ComponentModel.WarningException(String.Format("Fant ikke fri mva kode {0} i Uni Economy", Voucher.FreeVatCode) & vbCrLf & client.LastErrorMessage)
                     ElseIf draftLine.VatTypeID < 0 Then
                        Throw New ComponentModel.WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & client.LastErrorMessage)
                     End If
                  End If
               End If
            Else

               'Find vatcode from percentage
               If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode) Then
                  ' The percentage ranges are the same as in the other senders: exactly 14 gives
                  ' "33", 15 gives "31", and anything else gives "3".
                  Dim Percentage As Decimal = Cache(Of Vat).GetID(Voucher.VatCode).Percentage
                  If Percentage >= 6 AndAlso Percentage <= 14 Then
                     'antages å være matservering (inkl alkohol)
                     draftLine.VatTypeID = client.GetVatId("33")
                  ElseIf Percentage >= 14 AndAlso Percentage <= 20 Then
                     'antages å være matservering
                     draftLine.VatTypeID = client.GetVatId("31")
                  Else
                     draftLine.VatTypeID = client.GetVatId("3")
                  End If
                  If draftLine.VatTypeID = 0 Then
                     Throw New ComponentModel.WarningException("Mva kode ikke angitt. Benytter standard. Feil ved søk på mva kode i Uni Economy: " & client.LastErrorMessage)
                  ElseIf draftLine.VatTypeID < 0 Then
                     Throw New ComponentModel.WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & client.LastErrorMessage)
                  End If
               Else
                  draftLine.VatTypeID = client.GetVatId(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                  If draftLine.VatTypeID = 0 Then
                     Throw New ComponentModel.WarningException(String.Format("Fant ikke mva kode {0} i Uni Economy", Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode) & vbCrLf & client.LastErrorMessage)
                  ElseIf draftLine.VatTypeID < 0 Then
                     Throw New ComponentModel.WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & client.LastErrorMessage)
                  End If
               End If

            End If

            ' A Dimensions object is created by the first of project, department or AcObject that
            ' is positive, and the later ones reuse it, so one line can carry all three.
            If Voucher.Project > 0 Then
               draftLine.Dimensions = New UniMicro.Dimensions
               draftLine.Dimensions.ProjectID = client.GetProjectId(Voucher.Project)
            End If

            If Voucher.Department > 0 Then
               If draftLine.Dimensions Is Nothing Then draftLine.Dimensions = New UniMicro.Dimensions
               draftLine.Dimensions.DepartmentID = client.GetDepartmentId(Voucher.Department)
            End If

            If Voucher.AcObject > 0 Then
               If draftLine.Dimensions Is Nothing Then draftLine.Dimensions = New UniMicro.Dimensions
               draftLine.Dimensions.Dimension5ID = client.GetDimension5Id(Voucher.AcObject)
            End If

            journalEntry.DraftLines.Add(draftLine)

         End If

      Next

      ' Keys and values are trimmed and lowercased, and a key with no "=" gets an empty value.
      ' Dictionary.Add throws on a repeated key, so each option may appear only once.
      Dim voucherOptions As New Dictionary(Of String, String)

      Dim actionSpecified As Boolean = False
      If Not String.IsNullOrWhiteSpace(queryParameters) Then
         For Each str As String In queryParameters.Split("&"c)

            Dim KeyValue As String() = str.Split("="c)

            If Not String.IsNullOrWhiteSpace(KeyValue(0)) Then
               If KeyValue(0).Trim().ToLower() = "action" Then
                  actionSpecified = True
               End If

               If KeyValue.Length > 1 Then
                  voucherOptions.Add(KeyValue(0).Trim().ToLower(), KeyValue(1).Trim().ToLower())
               Else
                  voucherOptions.Add(KeyValue(0).Trim().ToLower(), String.Empty)
               End If
            End If
         Next
      End If
      ' If the caller gave no "action" option, Setup.PostVat decides whether the entry is booked
      ' or saved as a draft.
      If Not actionSpecified Then
         If currentSetup.PostVat Then
            'Bokfør med mva
            voucherOptions.Add("action", "book-journal-entries")
         Else
            'Lagre som utkast
            voucherOptions.Add("action", "save-journal-entries-as-draft")
         End If
      End If

      'Post data
      client.PostVouchers(New List(Of UniMicro.VoucherEntry)({journalEntry}), voucherOptions)

   End Function

#End Region


End Class
