' Posts a sorted list of journal vouchers to 24SevenOffice, or writes them to two
' semicolon-separated text files. The posting method logs in through one of two authentication
' services, depending on whether the username contains "@". It reuses the returned session hash as
' the ASP.NET_SessionId cookie on every later service call. Customer rows are looked up, or
' created from the local customer record, before their entries are built. All entries go into one
' bundle whose save response decides whether the receipt file is written. The export method writes
' unique customers first and then one line per kept voucher row, and returns the paths it
' produced.
Imports DRANEVEX.com.m24sevenoffice.AuthenticateService
Imports System.ComponentModel
Imports PELLANOR

Partial Public Class ElectronicVouchers
    ''' <summary>
    ''' Returns FileName after the bundle is saved and the receipt is written there. Vouchers must
    ''' hold at least one row, because the first row seeds the first voucher and the bundle name. An
    ''' empty list throws on Item(0), and the outer Catch turns that into a WarningException.
    ''' </summary>
    Private Shared Function SendTo24SevenOffice(FileName As String, vouchers As List(Of DRANEVEX.Voucher), JournalNo As Integer, Username As String, Password As String) As String
        ' Every exception below is caught at the end and rethrown as a WarningException with a
        ' prefixed message. Warnings thrown inside therefore reach the caller with the prefix
        ' added a second time.
        Try

            Dim Setup As New DRANEVEX.Setup
            Dim vgeneral As Integer
            Dim vinvoice As Integer
            Dim vcreditnote As Integer

            ' TryParse leaves 0 for blank or non-numeric setup values, and the checks below
            ' replace 0 with fixed defaults. For example, an empty VoucherTypeInvoice ends up as
            ' 2.
            Integer.TryParse(Setup.VoucherTypeGeneral, vgeneral)
            Integer.TryParse(Setup.VoucherTypeInvoice, vinvoice)
            Integer.TryParse(Setup.VoucherTypeCreditNote, vcreditnote)
            If vgeneral = 0 Then vgeneral = 6
            If vinvoice = 0 Then vinvoice = 2
            If vcreditnote = 0 Then vcreditnote = 4

            ' A new voucher starts whenever VoucherNo differs from the previous kept row. Rows
            ' sharing a number must therefore be adjacent after this sort, or one number is split
            ' into several vouchers.
            vouchers.Sort()

            ' buntVoucher and buntEntries always hold the group currently being filled. A group is
            ' moved into buntVouchers only when the number changes, or after the loop ends.
            Dim buntVouchers As New List(Of m24sevenoffice.AccountService.Voucher)
            Dim buntVoucher As New m24sevenoffice.AccountService.Voucher
            buntVoucher.TransactionNo = vouchers.Item(0).VoucherNo
            buntVoucher.Sort = vgeneral
            Dim currentVoucherNo As Integer = vouchers.Item(0).VoucherNo
            Dim buntEntries As New List(Of m24sevenoffice.AccountService.Entry)

            Dim sessCookie As Net.Cookie

            ' A username containing "@" goes through the identity-based login, which may also
            ' select a company. Any other username logs in with a client-type credential and does
            ' no identity selection.
            If (Username.Contains("@")) Then

                ' Beregne logg inn cookien
                ' For å logge inn må du gjøre et nettkall med de korrekte parameterne slik at vi får tilbake "session hash" som vi kan sende inn i senere kall
                ' Identity-tabellen inneholder mange ulike roller en bruker har tilgang til.
                ' For å velge en ident må vi gjøre et kall dit
                ' Ut fra identen vil brukeren få tilgang til klienter som vi kan bruke for å lese data og laste opp nye data

                Dim WSAuth As New com.m24sevenoffice.AuthenticateService.Authenticate
                Dim Cred As New com.m24sevenoffice.AuthenticateService.Credential
                Cred.Username = Username
                Cred.Password = Password
                Cred.ApplicationId = New Guid("00000000-0000-0000-0000-000000000000")

                ' An empty or whitespace hash is treated as a failed login, not as a session.
                Dim SessionHash As String = WSAuth.Login(Cred)

                If String.IsNullOrWhiteSpace(SessionHash) Then
                    Throw New System.ComponentModel.WarningException("Feil brukernavn eller passord for 24SO")
                End If

                ' Later services never log in again. They only present this hash as their session
                ' cookie.
                sessCookie = New Net.Cookie("ASP.NET_SessionId", SessionHash)

                ' GetIdentities and SetIdentity are sent with the same session cookie. The chosen
                ' identity is therefore set on the session that the later services reuse.
                WSAuth.CookieContainer = New Net.CookieContainer()
                WSAuth.CookieContainer.Add(New Uri(WSAuth.Url), sessCookie)

                ' With exactly one identity nothing is selected explicitly, and the session is
                ' used as returned by the login.
                Dim Identities As com.m24sevenoffice.AuthenticateService.Identity() = WSAuth.GetIdentities()
                If (Identities.Count = 0) Then
                    Throw New System.ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
                ElseIf (Identities.Count > 1) Then
                    Dim SelIdent As com.m24sevenoffice.AuthenticateService.Identity = Nothing
                    ' Without an agreement number, the client name is compared case-insensitively
                    ' with either setup name, and the first match wins.
                    If String.IsNullOrWhiteSpace(Setup.AccountingJournalAgreementNo) Then
                        ' Hent ut identen som tilhører klienten som har samme navn som firmaet i oppsett
                        For Each Ident As com.m24sevenoffice.AuthenticateService.Identity In Identities
                            If Ident.Client.Name.ToLower() = Setup.Name.ToLower OrElse Ident.Client.Name.ToLower() = Setup.Name2.ToLower() Then
                                SelIdent = Ident
                                Exit For
                            End If
                        Next

                        ' Both branches fail when nothing matched. They differ only in whether the
                        ' message also names Name2.
                        If SelIdent Is Nothing AndAlso String.IsNullOrWhiteSpace(Setup.Name2) Then
                            Throw New System.ComponentModel.WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i GaldeRel: " & Setup.Name)
                        ElseIf SelIdent Is Nothing Then
                            Throw New System.ComponentModel.WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i GaldeRel: " & Setup.Name & " eller " & Setup.Name2)
                        End If
                    Else
                        Dim accountingjournalagreementno As Long
                        ' A numeric agreement number, such as 12345, is matched against the client
                        ' Id. Any other text is matched case-insensitively against the client name
                        ' instead.
                        If Long.TryParse(Setup.AccountingJournalAgreementNo, accountingjournalagreementno) Then
                            ' Hent ut identen som tilhører klienten med samme id som parsed journal avtalenr i oppsett
                            For Each Ident As com.m24sevenoffice.AuthenticateService.Identity In Identities
                                If Ident.Client.Id = accountingjournalagreementno Then
                                    SelIdent = Ident
                                    Exit For
                                End If
                            Next
                            If SelIdent Is Nothing Then
                                Throw New System.ComponentModel.WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men ingen hadde klient id lik det som var angitt i oppsett i GaldeRel: {0}", accountingjournalagreementno))
                            End If
                        Else
                            ' Hent ut identen som tilhører klienten med samme navn som i felt journal avtalenr i oppsett
                            For Each Ident As com.m24sevenoffice.AuthenticateService.Identity In Identities
                                If Ident.Client.Name.ToLower = Setup.AccountingJournalAgreementNo.ToLower Then
                                    SelIdent = Ident
                                    Exit For
                                End If
                            Next
                            If SelIdent Is Nothing Then
                                Throw New System.ComponentModel.WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men ingen hadde navn lik det som var angitt i oppsett i GaldeRel: {0}", Setup.AccountingJournalAgreementNo))
                            End If
                        End If
                    End If

                    ' This is reached only when a match was found, because every miss above throws
                    ' first.
                    WSAuth.SetIdentity(SelIdent)
                End If

            Else
                ' This login does not pick an identity. Its hash is wrapped in the same cookie
                ' name as the other branch, so the code after the If treats both logins the same
                ' way.
                Dim Authenticate As New DRANEVEX.m24sevenoffice.Authenticate.Authenticate
                Dim Cred As New DRANEVEX.m24sevenoffice.Authenticate.Credential()
                Cred.Username = Username
                Cred.Password = Password
                Cred.Type = m24sevenoffice.Authenticate.CredentialType.Client
                Dim SessionHash As String = Authenticate.Login(Cred)
                If String.IsNullOrWhiteSpace(SessionHash) Then
                    Throw New System.ComponentModel.WarningException("Feil brukernavn eller passord for 24SO")
                End If
                sessCookie = New Net.Cookie("ASP.NET_SessionId", SessionHash)
            End If

            ' SequenceId runs across the whole bundle and is never reset per voucher. With three
            ' kept rows in two vouchers, the entries get 1, 2 and 3.
            Dim vorder As Decimal = 1

            ' One CompanyService instance serves every customer lookup and save in the loop, and
            ' always with the session cookie.
            Dim CompanyService As New m24sevenoffice.CompanyService.CompanyService()
            ' Set the session cookie so that we won't need to login again in subsequent webservice calls
            CompanyService.CookieContainer = New Net.CookieContainer()
            CompanyService.CookieContainer.Add(New Uri(CompanyService.Url), sessCookie)

            For Each voucher As Voucher In vouchers

                ' Rows with a negative VAT code are skipped. So are rows whose amount rounds to
                ' zero at two decimals: 0.004 is skipped, while 0.005 rounds away from zero to
                ' 0.01 and is kept.
                If voucher.VatCode < 0 OrElse Decimal.Round(voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                    ' Ignorer denne
                Else
                    ' Closing the previous group here also resets Sort to the general type. Each
                    ' new voucher starts as general until one of its customer rows changes it.
                    If voucher.VoucherNo <> currentVoucherNo Then
                        buntVoucher.Entries = buntEntries.ToArray()
                        buntVouchers.Add(buntVoucher)
                        buntVoucher = New m24sevenoffice.AccountService.Voucher
                        buntVoucher.TransactionNo = voucher.VoucherNo
                        buntVoucher.Sort = vgeneral
                        buntEntries = New List(Of m24sevenoffice.AccountService.Entry)
                        currentVoucherNo = voucher.VoucherNo
                    End If
                    Dim buntEntry As New m24sevenoffice.AccountService.Entry
                    buntEntry.SequenceId = vorder
                    vorder += 1
                    If voucher.AccountType = AccountTypeEnum.Customer Then
                        ' Outside cash journals, a customer row sets the sort of the whole
                        ' voucher: credit note for a negative amount, invoice otherwise. When a
                        ' voucher has several customer rows, the last one decides.
                        If voucher.VoucherOrigin <> VoucherOriginEnum.CashJournal Then
                            If voucher.Amount < 0 Then
                                buntVoucher.Sort = vcreditnote
                            Else
                                buntVoucher.Sort = vinvoice
                            End If
                        End If

                        Dim msRest As New m24sevenoffice.CompanyService.CompanySearchParameters()
                        msRest.CompanyId = voucher.Account

                        ' The company is looked up by the voucher's account number, requesting
                        ' only the Id and ledger account fields. There is no cache, so each
                        ' customer row makes its own call.
                        Dim Customers As m24sevenoffice.CompanyService.Company() = CompanyService.GetCompanies(msRest, New String() {"CompanyId", "LedgerCustomerAccount"})

                        ' When 24SevenOffice has no such company, it can only be created from the
                        ' attached local customer. Without one, posting stops.
                        If Customers.Count = 0 Then
                            If voucher.Customer Is Nothing Then
                                Throw New System.ComponentModel.WarningException("Kunde " & voucher.Account & " eksisterte ikke i 24SevenOffice og heller ikke i GaldeRel, så vi kunne ikke laste den opp. Opprett den i GaldeRel eller direkte i 24SevenOffice.")
                            Else
                                ' The new company is sent with an explicitly set Id equal to the
                                ' local CustomerNo.
                                Dim company As New m24sevenoffice.CompanyService.Company()
                                company.ExplicitlySpecifyNewCompanyId = True
                                company.ExplicitlySpecifyNewCompanyIdSpecified = True
                                company.Type = m24sevenoffice.CompanyService.CompanyType.Business
                                company.Id = voucher.Customer.CustomerNo ' Vi informerer 24SO om hvilket nummer i form av id
                                Dim address As New m24sevenoffice.CompanyService.Address()
                                address.Street = voucher.Customer.MailingAddress
                                address.PostalCode = voucher.Customer.MailingZip
                                address.PostalArea = voucher.Customer.MailingCity
                                ' A country ID of 0 or less falls back to "NO". The visiting
                                ' address reuses the postal address's country rather than a
                                ' country of its own.
                                address.Country = If(voucher.Customer.MailingCountry.ID > 0, voucher.Customer.MailingCountry.Alpha2, "NO")
                                company.Addresses = New m24sevenoffice.CompanyService.Addresses()
                                company.Addresses.Post = address
                                address = New m24sevenoffice.CompanyService.Address()
                                address.Street = voucher.Customer.VisitingAddress
                                address.PostalCode = voucher.Customer.VisitingZip
                                address.PostalArea = voucher.Customer.VisitingCity
                                address.Country = company.Addresses.Post.Country
                                company.Addresses.Visit = address
                                company.Country = If(voucher.Customer.MailingCountry.ID > 0, voucher.Customer.MailingCountry.Alpha2, "NO")
                                company.Name = voucher.Customer.Name
                                company.OrganizationNumber = voucher.Customer.CompanyNo
                                ' The work email comes from Email, or from Email2 only when Email
                                ' is empty. The EmailAddresses holder is created lazily, so it
                                ' stays Nothing when no email is known.
                                If voucher.Customer.Email <> String.Empty Then
                                    If company.EmailAddresses Is Nothing Then
                                        company.EmailAddresses = New m24sevenoffice.CompanyService.EmailAddresses()
                                    End If
                                    Dim EmailAddress As New m24sevenoffice.CompanyService.EmailAddress()
                                    EmailAddress.Value = voucher.Customer.Email

                                    company.EmailAddresses.Work = EmailAddress
                                ElseIf voucher.Customer.Email2 <> String.Empty Then
                                    If company.EmailAddresses Is Nothing Then
                                        company.EmailAddresses = New m24sevenoffice.CompanyService.EmailAddresses()
                                    End If
                                    Dim EmailAddress As New m24sevenoffice.CompanyService.EmailAddress()
                                    EmailAddress.Value = voucher.Customer.Email2

                                    company.EmailAddresses.Work = EmailAddress
                                End If
                                If voucher.Customer.InvoiceEmail <> String.Empty Then
                                    If company.EmailAddresses Is Nothing Then
                                        company.EmailAddresses = New m24sevenoffice.CompanyService.EmailAddresses()
                                    End If
                                    Dim EmailAddress As New m24sevenoffice.CompanyService.EmailAddress()
                                    EmailAddress.Value = voucher.Customer.InvoiceEmail

                                    company.EmailAddresses.Invoice = EmailAddress
                                End If
                                ' Telephone fills the work number and Phone fills the mobile
                                ' number. PhoneNumbers is created only when at least one of them
                                ' is non-empty.
                                If voucher.Customer.Telephone <> String.Empty Then
                                    If company.PhoneNumbers Is Nothing Then
                                        company.PhoneNumbers = New m24sevenoffice.CompanyService.PhoneNumbers()
                                    End If

                                    Dim PhoneNumber As New m24sevenoffice.CompanyService.PhoneNumber()
                                    PhoneNumber.Value = voucher.Customer.Telephone

                                    company.PhoneNumbers.Work = PhoneNumber
                                End If
                                If voucher.Customer.Phone <> String.Empty Then
                                    If company.PhoneNumbers Is Nothing Then
                                        company.PhoneNumbers = New m24sevenoffice.CompanyService.PhoneNumbers()
                                    End If

                                    Dim PhoneNumber As New m24sevenoffice.CompanyService.PhoneNumber()
                                    PhoneNumber.Value = voucher.Customer.Phone

                                    company.PhoneNumbers.Mobile = PhoneNumber
                                End If
                                ' A call failure and an error reported inside the returned company
                                ' both become warnings that name the customer number.
                                Try
                                    Customers = CompanyService.SaveCompanies(New m24sevenoffice.CompanyService.Company() {company})
                                Catch ex As Exception
                                    Throw New System.ComponentModel.WarningException(String.Format("24Seven returnerte feilmelding ved forsøk på å lagre kunde {0}. Feilmeldingen var {1}", voucher.Customer.CustomerNo, ex.Message))
                                End Try
                                ' After a successful save, Customers holds the saved company, so
                                ' the code below reads its Id exactly as it would for an existing
                                ' customer.
                                If Customers.Count = 0 Then
                                    Throw New System.ComponentModel.WarningException("24Seven returnerte blankt svar ved forsøk på å lagre kunde " & voucher.Customer.CustomerNo)
                                ElseIf Customers(0).APIException IsNot Nothing Then
                                    Throw New System.ComponentModel.WarningException("Kunne ikke laste opp kunden " & voucher.Customer.CustomerNo & ". Feilmeldingen var: " & Customers(0).APIException.Message)
                                End If
                            End If
                        End If
                        ' The entry points at the company Id and at its ledger customer account.
                        buntEntry.CustomerId = Customers(0).Id
                        buntEntry.AccountId = Customers(0).LedgerCustomerAccount
                        ' When the company has no ledger account (0), account 1500 is used.
                        If buntEntry.AccountId = 0 Then
                            buntEntry.AccountId = 1500
                        End If
                    Else
                        buntEntry.AccountId = voucher.Account
                    End If

                    ' A non-zero currency amount means the entry is posted in foreign currency.
                    ' Otherwise the gross amount is posted, rounded to two decimals.
                    If voucher.CurrencyAmount <> 0 Then
                        buntEntry.Amount = voucher.CurrencyAmount
                        buntEntry.CurrencyId = voucher.Currency
                        ' The rate is the local amount per currency unit. For example, Amount 1000
                        ' with CurrencyAmount 100 gives a rate of 10.
                        buntEntry.CurrencyRate = voucher.Amount / voucher.CurrencyAmount
                        Dim Currency As Currency = GetCurrency(voucher.Currency)
                        ' When the currency has an exchange unit, the rate is scaled to that unit:
                        ' unit 100 turns 10 into 1000. Without a known currency or unit, the unit
                        ' is 1 and the rate stays unscaled.
                        If Currency IsNot Nothing AndAlso Currency.ExchangeUnit > 0 Then
                            buntEntry.CurrencyUnit = Currency.ExchangeUnit
                            buntEntry.CurrencyRate *= buntEntry.CurrencyUnit
                        Else
                            buntEntry.CurrencyUnit = 1
                        End If
                    Else
                        buntEntry.Amount = Decimal.Round(voucher.BrtoAmount, 2, MidpointRounding.AwayFromZero)
                    End If
                    buntEntry.Date = voucher.VoucherDate
                    buntEntry.Period = 0 ' System distribusjon på periode
                    buntEntry.DepartmentId = voucher.Department
                    buntEntry.Comment = voucher.Description
                    ' The invoice number is preferred as reference. When there is none, rows with
                    ' a due date fall back to the voucher number.
                    If voucher.InvoiceNo > 0 Then
                        buntEntry.InvoiceReferenceNo = voucher.InvoiceNo
                    ElseIf voucher.DueDate.HasValue Then
                        buntEntry.InvoiceReferenceNo = voucher.VoucherNo
                    End If

                    If voucher.DueDate.HasValue Then
                        buntEntry.DueDate = voucher.DueDate.Value
                    End If
                    buntEntry.InvoiceOcr = voucher.KidCode
                    buntEntry.ProjectId = voucher.Project
                    ' A positive VAT code uses the cached external code only when it is non-empty,
                    ' and otherwise leaves TaxNo unset. Code 0 uses the free-text VAT code, or 0
                    ' when that is empty.
                    If voucher.VatCode > 0 Then
                        If Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode <> String.Empty Then
                            buntEntry.TaxNo = Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode
                        End If
                    Else
                        If voucher.FreeVatCode <> String.Empty Then
                            buntEntry.TaxNo = voucher.FreeVatCode
                        Else
                            buntEntry.TaxNo = 0
                        End If
                    End If
                    buntEntries.Add(buntEntry)
                End If
            Next

            ' The last open group is added here. If every row was skipped, this is the first
            ' voucher with no entries.
            buntVoucher.Entries = buntEntries.ToArray()
            buntVouchers.Add(buntVoucher)

            Dim bunt As New m24sevenoffice.AccountService.Bundle
            bunt.BundleDirectAccounting = False
            bunt.Vouchers = buntVouchers.ToArray()
            bunt.YearId = 0
            Dim Description As String
            ' The bundle name comes from the origin of the first sorted row, even if that row
            ' itself was skipped.
            Select Case vouchers(0).VoucherOrigin
                Case VoucherOriginEnum.CashJournal
                    Description = "ALTALIO kassejournal " & JournalNo
                Case VoucherOriginEnum.InvoiceJournal
                    Description = "ALTALIO fakturajournal " & JournalNo
                Case VoucherOriginEnum.WebJournal
                    Description = "ALTALIO webjournal " & JournalNo
                Case Else
                    Description = "ALTALIO journal " & JournalNo
            End Select
            bunt.Name = Description

            ' The single bundle is sent inside a list, with AllowDifference set to True.
            Dim buntList As New m24sevenoffice.AccountService.BundleList()
            buntList.Bundles = New m24sevenoffice.AccountService.Bundle() {bunt}
            buntList.SaveOption = 1
            buntList.AllowDifference = True

            Dim AccountService As New m24sevenoffice.AccountService.AccountService()
            AccountService.CookieContainer = New Net.CookieContainer
            AccountService.CookieContainer.Add(New Uri(AccountService.Url), sessCookie)
            Dim Res As m24sevenoffice.AccountService.SaveResponse = AccountService.SaveBundleList(buntList)
            ' Only Ok continues to the receipt. Every other response type, including unknown ones,
            ' throws a warning.
            Select Case Res.Type
                Case m24sevenoffice.AccountService.ResponsType.DataAlreadySaved
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding: Data allerede lagret")
                Case m24sevenoffice.AccountService.ResponsType.DublicateData
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding: Data eksisterer allerede")
                Case m24sevenoffice.AccountService.ResponsType.Exception
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding.")
                Case m24sevenoffice.AccountService.ResponsType.NotAuthenticated
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding: Brukernavn og passord er feil")
                Case m24sevenoffice.AccountService.ResponsType.NotSaved
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding: Bunt ikke lagret")
                Case m24sevenoffice.AccountService.ResponsType.Ok
                Case m24sevenoffice.AccountService.ResponsType.SystemError
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding: System feilmelding")
                Case Else
                    Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en ukjent feilmelding")
            End Select


            ' The receipt overwrites any existing file and is written in code page 1252. The
            ' service's own description is appended only when it is non-empty.
            Dim s As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
            s.WriteLine("Bunt fra GaldeRel er lagret i 24SevenOffice med beskrivelsen " & Description)
            If Res.Description <> String.Empty Then
                s.WriteLine()
                s.WriteLine("Melding fra 24SevenOffice:")
                s.WriteLine(Res.Description)
            End If
            s.Close()
            Return FileName
        Catch ex As Exception
            Throw New System.ComponentModel.WarningException("24SevenOffice returnerte en feilmelding: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes two files and returns their paths: the customer file first, and only when at least
    ''' one customer was written, then FileName. No web service is called.
    ''' </summary>
    Private Shared Function n4bAXToDisk(FileName As String, Vouchers As List(Of DRANEVEX.Voucher)) As List(Of String)
        Dim Setup As New DRANEVEX.Setup

        Dim Stream As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' ChangeExtension adds a dot in front of an extension that lacks one. "journal.txt"
        ' therefore becomes "journal._Cus.txt".
        Dim CustomerFileName As String = IO.Path.ChangeExtension(FileName, "_Cus.txt")
        ' The customer file is created and overwritten even when it ends up empty. It is left out
        ' of the returned list in that case.
        Dim StreamCustomer As New IO.StreamWriter(CustomerFileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim CustomersHasBeenWritten As Boolean = False

        ' Amounts are written with a dot as decimal separator, a minus sign and no grouping,
        ' whatever the machine's culture.
        Dim nfi As New System.Globalization.NumberFormatInfo
        nfi.NumberDecimalDigits = 2
        nfi.NumberDecimalSeparator = "."
        nfi.NumberGroupSeparator = String.Empty
        nfi.NegativeSign = "-"

        ' Each customer is written once, keyed on CustomerNo. Rows later skipped from the voucher
        ' file still contribute their customer here.
        Dim CustomersWritten As New List(Of Integer)
        For Each V As Voucher In Vouchers
            If V.Customer IsNot Nothing Then
                If Not CustomersWritten.Contains(V.Customer.CustomerNo) Then
                    CustomersWritten.Add(V.Customer.CustomerNo)

                    StreamCustomer.Write("CT01")
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.CustomerNo)
                    StreamCustomer.Write(";")
                    ' The invoice customer column stays empty unless that customer has a positive
                    ' number.
                    If V.Customer.InvoiceCustomer.CustomerNo > 0 Then StreamCustomer.Write(V.Customer.InvoiceCustomer.CustomerNo)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Name)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.MailingAddress)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.MailingAddress2)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.MailingZip)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.MailingCity)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.MailingCountry)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Telephone)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Phone)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Telefax)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Email)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.CompanyNo)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Currency.ISO)
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(";")
                    StreamCustomer.Write(V.Customer.Contact)
                    StreamCustomer.WriteLine()

                    CustomersHasBeenWritten = True
                End If
            End If
        Next

        ' The customer file is complete before any voucher line is written.
        StreamCustomer.Close()

        For Each V As Voucher In Vouchers

            ' The same skip rule as the online posting applies here: a negative VAT code, or an
            ' amount that rounds to zero.
            If V.VatCode < 0 OrElse Decimal.Round(V.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                ' Ignorer denne
            Else
                ' Whether a currency is found decides both the amount column and whether the two
                ' trailing currency columns are written.
                Dim Currency As Currency = GetCurrency(V.Currency)

                If V.AccountType = AccountTypeEnum.Customer Then
                    Stream.Write("K") 'Kundefaktura
                Else
                    Stream.Write("F") 'Leverandørfaktura
                End If
                Stream.Write(";")
                Stream.Write(V.Account) 'kunde/leverandør
                Stream.Write(";")
                Stream.Write(V.Description) 'Tekst
                Stream.Write(";")
                ' Without a currency, the gross amount is written with "NOK". With one, the
                ' currency amount is written with that currency's ISO code.
                If Currency Is Nothing Then
                    Stream.Write(V.BrtoAmount.ToString("0.00", nfi))  'Beløp
                    Stream.Write(";")
                    Stream.Write("NOK")
                Else
                    Stream.Write(V.CurrencyAmount.ToString("0.00", nfi))  'Beløp
                    Stream.Write(";")
                    Stream.Write(Currency.ISO)
                End If
                Stream.Write(";")
                ' Code 0 writes the free-text VAT code. Other codes write their external code when
                ' it is non-empty, and otherwise the numeric code.
                If V.VatCode = 0 Then
                    Stream.Write(V.FreeVatCode)  'Mva.kode
                Else
                    Dim extVatCode As String = Cache(Of Vat).GetID(V.VatCode).ExternalVatCode
                    If extVatCode <> String.Empty Then
                        Stream.Write(extVatCode)  'Mva.kode
                    Else
                        Stream.Write(V.VatCode)  'Mva.kode
                    End If
                End If
                Stream.Write(";")
                If V.Department > 0 Then Stream.Write(V.Department) 'Avdeling
                Stream.Write(";")
                If V.Project > 0 Then Stream.Write(V.Project) 'Prosjekt
                Stream.Write(";")
                If V.AcObject > 0 Then Stream.Write(V.AcObject) 'Objekt
                Stream.Write(";")
                Stream.Write(V.VoucherDate.ToString("ddMMyyyy")) 'Fakturadato dato
                Stream.Write(";")
                Stream.Write(V.VoucherNo) 'trekknr
                Stream.Write(";")
                ' Both branches fill two columns, either reference and due date or two empty ones,
                ' so the KID column keeps its position.
                If V.DueDate.HasValue Then
                    Stream.Write(V.VoucherNo) 'Ref inv nr
                    Stream.Write(";")
                    Stream.Write(V.DueDate.Value.ToString("ddMMyyyy")) 'Forfallsdato dato
                Else
                    Stream.Write(";")
                End If
                Stream.Write(";") 'kid
                If V.KidCode IsNot Nothing Then Stream.Write(V.KidCode)
                Stream.Write(";")
                ' Lines without a currency end after the KID column. Lines with one add the rate
                ' and the currency amount.
                If Currency IsNot Nothing Then
                    If V.CurrencyAmount <> 0 Then
                        ' The rate is written per 100 currency units. Amount 1050 and
                        ' CurrencyAmount 100 give 10.5 × 100 = 1050, written as "1050.00".
                        Stream.Write(((V.Amount / V.CurrencyAmount) * 100).ToString("n", nfi))
                    Else
                        Stream.Write(0)
                    End If
                    Stream.Write(";")
                    Stream.Write(V.CurrencyAmount.ToString("n", nfi))
                End If
                Stream.WriteLine()
            End If
        Next
        Stream.Close()
        ' The customer path comes before the voucher path, so callers get files in the order they
        ' were written.
        Dim Ret As New List(Of String)
        If CustomersHasBeenWritten Then Ret.Add(CustomerFileName)
        Ret.Add(FileName)
        Return Ret
    End Function
End Class
