' Exports accounting voucher lines from this class to outside systems, either by posting them to
' the 24SevenOffice SOAP services or by writing semicolon-separated text files. The SOAP path logs
' in once, and where the login is e-mail based it picks one company identity. It then looks up or
' creates each referenced customer and groups the lines into remote vouchers inside a single
' bundle. That bundle is saved with one call, and a short receipt file is written. The file path
' writes a customer file and then a voucher file, and returns their paths in that order.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Text
Imports PELLANOR
Imports DRANEVEX.com.m24sevenoffice.AuthenticateService
Imports DRANEVEX.m24sevenoffice

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Only returns FileName after a successful save. Every failure, including the
    ''' WarningExceptions raised inside, is caught at the end and rethrown as a WarningException
    ''' with a prefixed message, so callers only need to handle that one type. The vouchers list is
    ''' sorted in place and must hold at least one item, since vouchers(0) is read before the loop.
    ''' </summary>
    Private Shared Function SendTo24SevenOffice(ByVal FileName As String, ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, ByVal Username As String, ByVal Password As String) As String
        Try
            Dim s As New Setup()

            Dim VoucherTypeGeneral As Integer
            ' TryParse leaves the target at 0 when the setup value is blank or not numeric, which
            ' is what the fallbacks below test for.
            Integer.TryParse(s.VoucherTypeGeneral, VoucherTypeGeneral)
            Dim VoucherTypeInvoice As Integer
            Integer.TryParse(s.VoucherTypeInvoice, VoucherTypeInvoice)
            Dim VoucherTypeCreditNote As Integer
            Integer.TryParse(s.VoucherTypeCreditNote, VoucherTypeCreditNote)
            ' The fallback type numbers apply only when the setup value parsed to 0; any other
            ' parsed value is used as it stands.
            If VoucherTypeGeneral = 0 Then VoucherTypeGeneral = 6
            If VoucherTypeInvoice = 0 Then VoucherTypeInvoice = 2
            If VoucherTypeCreditNote = 0 Then VoucherTypeCreditNote = 4

            ' Grouping below starts a new remote voucher whenever VoucherNo changes, so lines that
            ' share a number must be consecutive after this sort to land in the same voucher.
            vouchers.Sort()
            Dim lstVouchers As New List(Of m24sevenoffice.AccountService.Voucher)
            Dim objVoucher As New m24sevenoffice.AccountService.Voucher
            objVoucher.TransactionNo = vouchers(0).VoucherNo
            objVoucher.Sort = VoucherTypeGeneral
            Dim LastVoucherNo As Integer = vouchers(0).VoucherNo
            Dim objEntries As New List(Of m24sevenoffice.AccountService.Entry)
            Dim SequenceIDcommon As Decimal = 1
            ' The session cookie is created by whichever login branch runs and is then attached to
            ' the company and account services, so all later calls share that session.
            Dim Cookie As System.Net.Cookie
            ' A user name with "@" goes through the identity-based authentication service. Any
            ' other user name logs in with a client credential, and no company selection happens
            ' on that path.
            If Username.Contains("@") Then

                Dim authenticate As New com.m24sevenoffice.AuthenticateService.Authenticate
                Dim crendital As New com.m24sevenoffice.AuthenticateService.Credential
                crendital.Username = Username
                crendital.Password = Password
                crendital.ApplicationId = New Guid("00000000-0000-0000-0000-000000000000")
                Dim r As String = authenticate.Login(crendital)
                If String.IsNullOrWhiteSpace(r) Then Throw New WarningException("Feil brukernavn eller passord for 24SO")

                Cookie = New System.Net.Cookie("ASP.NET_SessionId", r)
                authenticate.CookieContainer = New System.Net.CookieContainer
                ' The cookie is attached to the authentication client itself so that GetIdentities
                ' and SetIdentity run inside the session that Login just opened.
                authenticate.CookieContainer.Add(New System.Uri(authenticate.Url), Cookie)
                Dim lstIdentities() As com.m24sevenoffice.AuthenticateService.Identity = authenticate.GetIdentities
                If lstIdentities.Count = 0 Then Throw New WarningException("Bruker hadde ikke tilgang til noen firmaer")
                ' With exactly one identity no SetIdentity call is made and the session keeps its
                ' default company.
                If lstIdentities.Count > 1 Then
                    '' 20200923: Don't need to ask for company right now because either "Export journalno to" (2-code) is used or it comes from the building. 
                    ' Just look for identity matching #2-code or name of building or 'Add extra info to group by previous payee'
                    ' So only take identity .. if present
                    Dim wantedIdentity As com.m24sevenoffice.AuthenticateService.Identity = Nothing
                    ' A blank setup value means the company is matched by name. Client.Name is
                    ' compared case-insensitively against either setup name, and the first match
                    ' wins.
                    If String.IsNullOrWhiteSpace(s.AccountingJournalAgreementNo) Then
                        For Each ident In lstIdentities
                            If ident.Client.Name.ToLower = s.Name.ToLower OrElse ident.Client.Name.ToLower = s.Name2.ToLower Then
                                wantedIdentity = ident
                                Exit For
                            End If
                        Next
                        If wantedIdentity Is Nothing Then
                            If String.IsNullOrWhiteSpace(s.Name2) Then
                                Throw New WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i Galderel: " & s.Name)
                            Else
                                Throw New WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i Galderel: " & s.Name & " eller " & s.Name2)
                            End If

                        End If
                    Else
                        Dim ClientId As Long
                        ' A numeric setup value is matched against Client.Id. A non-numeric one is
                        ' matched against the client name, again case-insensitively.
                        If Long.TryParse(s.AccountingJournalAgreementNo, ClientId) Then  ' If it is a number then look for matching client id
                            For Each ident In lstIdentities
                                If ident.Client.Id = ClientId Then
                                    wantedIdentity = ident
                                    Exit For
                                End If
                            Next

                            If wantedIdentity Is Nothing Then
                                Throw New WarningException($"Bruker hadde tilgang til flere firmaer, men ingen hadde klient id lik det som var angitt i oppsett i Galderel: {ClientId}")
                            End If
                        Else ' If it is not a number compare with name
                            For Each ident In lstIdentities
                                If ident.Client.Name.ToLower = s.AccountingJournalAgreementNo.ToLower Then
                                    wantedIdentity = ident
                                    Exit For
                                End If
                            Next
                            If wantedIdentity Is Nothing Then
                                Throw New WarningException($"Bruker hadde tilgang til flere firmaer, men ingen hadde navn lik det som var angitt i oppsett i Galderel: {s.AccountingJournalAgreementNo}")
                            End If
                        End If
                    End If
                    ' Switches the session to the chosen company, so every later service call
                    ' using this cookie works in that company.
                    authenticate.SetIdentity(wantedIdentity)
                End If
            Else
                Dim authenticate As New m24sevenoffice.Authenticate.Authenticate
                Dim crendital As New m24sevenoffice.Authenticate.Credential
                crendital.Username = Username
                crendital.Password = Password
                crendital.Type = m24sevenoffice.Authenticate.CredentialType.Client
                Dim r As String = authenticate.Login(crendital)

                If String.IsNullOrWhiteSpace(r) Then Throw New WarningException("Feil brukernavn eller passord for 24SO")

                Cookie = New System.Net.Cookie("ASP.NET_SessionId", r)
            End If

            ' SequenceId runs across the whole bundle and is never reset per voucher. For example,
            ' three kept lines spread over two vouchers get 1, 2 and 3.
            Dim ElementID As Decimal = 1
            Dim CompanySoapService As New m24sevenoffice.CompanyService.CompanyService
            CompanySoapService.CookieContainer = New System.Net.CookieContainer
            CompanySoapService.CookieContainer.Add(New System.Uri(CompanySoapService.Url), Cookie)
            For Each vou In vouchers
                ' Rounds to two decimals away from zero before testing. An Amount of 0.004 becomes
                ' 0.00 and is skipped, while 0.005 becomes 0.01 and is kept.
                If vou.VatCode < 0 OrElse Math.Round(vou.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                    Continue For '' VatCode < 0 means this voucher should not be in the export
                    ''Beløp 0 skal ikke føres
                End If
                ' A change of VoucherNo closes the current remote voucher with the entries
                ' gathered so far and opens a fresh one of the general type. Its type may later be
                ' changed by a customer line.
                If Not vou.VoucherNo = LastVoucherNo Then
                    objVoucher.Entries = objEntries.ToArray
                    lstVouchers.Add(objVoucher)
                    objVoucher = New m24sevenoffice.AccountService.Voucher
                    objVoucher.TransactionNo = vou.VoucherNo
                    objVoucher.Sort = VoucherTypeGeneral
                    objEntries = New List(Of m24sevenoffice.AccountService.Entry)
                    LastVoucherNo = vou.VoucherNo
                End If
                Dim objEntry As New m24sevenoffice.AccountService.Entry
                objEntry.SequenceId = ElementID
                ElementID += 1
                If vou.AccountType = AccountTypeEnum.Customer Then
                    ' Cash-journal customer lines leave the voucher type alone. For other origins,
                    ' a negative amount makes it a credit note and any other amount makes it an
                    ' invoice. When a voucher holds several customer lines, the last one decides.
                    If Not vou.VoucherOrigin = VoucherOriginEnum.CashJournal Then
                        If vou.Amount < 0 Then
                            objVoucher.Sort = VoucherTypeCreditNote
                        Else
                            objVoucher.Sort = VoucherTypeInvoice
                        End If
                    End If
                    ' Check that customer exists
                    Dim par As New m24sevenoffice.CompanyService.CompanySearchParameters()
                    par.CompanyId = vou.Account
                    ' Asks only for the CompanyId and LedgerCustomerAccount fields. An empty
                    ' result means the customer is unknown remotely and has to be created from the
                    ' local customer before the entry can reference it.
                    Dim arrRes As m24sevenoffice.CompanyService.Company() = CompanySoapService.GetCompanies(par, New String() {"CompanyId", "LedgerCustomerAccount"})
                    If arrRes.Length = 0 Then
                        If vou.Customer Is Nothing Then
                            Throw New WarningException("Kunde " & vou.Account & " eksisterte ikke i 24SevenOffice og heller ikke i Galderel, så vi kunne ikke laste den opp. Opprett den i Galderel eller direkte i 24SevenOffice.")
                        End If
                        Dim comp As New m24sevenoffice.CompanyService.Company
                        ' The new company is saved under the local customer number as an explicit
                        ' id, so later lookups by vou.Account find it.
                        comp.ExplicitlySpecifyNewCompanyId = True
                        comp.ExplicitlySpecifyNewCompanyIdSpecified = True
                        comp.Type = m24sevenoffice.CompanyService.CompanyType.Business
                        comp.Id = vou.Customer.CustomerNo
                        Dim addr As New m24sevenoffice.CompanyService.Address
                        addr.Street = vou.Customer.MailingAddress
                        addr.PostalCode = vou.Customer.MailingZip
                        addr.PostalArea = vou.Customer.MailingCity
                        ' A mailing country with ID 0 or less falls back to "NO". The visiting
                        ' address and the company itself reuse that same country.
                        addr.Country = If(vou.Customer.MailingCountry.ID > 0, vou.Customer.MailingCountry.Alpha2, "NO")
                        comp.Addresses = New m24sevenoffice.CompanyService.Addresses
                        comp.Addresses.Post = addr

                        addr = New m24sevenoffice.CompanyService.Address
                        addr.Street = vou.Customer.VisitingAddress
                        addr.PostalCode = vou.Customer.VisitingZip
                        addr.PostalArea = vou.Customer.VisitingCity
                        addr.Country = comp.Addresses.Post.Country
                        comp.Addresses.Visit = addr

                        comp.Country = If(vou.Customer.MailingCountry.ID > 0, vou.Customer.MailingCountry.Alpha2, "NO")
                        comp.Name = vou.Customer.Name
                        comp.OrganizationNumber = vou.Customer.CompanyNo
                        ' Email takes the work slot and Email2 is only used when Email is empty.
                        ' InvoiceEmail fills a separate slot, independent of the other two.
                        If vou.Customer.Email <> String.Empty Then
                            If comp.EmailAddresses Is Nothing Then comp.EmailAddresses = New m24sevenoffice.CompanyService.EmailAddresses
                            Dim emailaddress As New m24sevenoffice.CompanyService.EmailAddress
                            emailaddress.Value = vou.Customer.Email
                            comp.EmailAddresses.Work = emailaddress
                        ElseIf vou.Customer.Email2 <> String.Empty Then
                            If comp.EmailAddresses Is Nothing Then comp.EmailAddresses = New m24sevenoffice.CompanyService.EmailAddresses
                            Dim emailaddress As New m24sevenoffice.CompanyService.EmailAddress
                            emailaddress.Value = vou.Customer.Email2
                            comp.EmailAddresses.Work = emailaddress
                        End If
                        If vou.Customer.InvoiceEmail <> String.Empty Then
                            If comp.EmailAddresses Is Nothing Then comp.EmailAddresses = New m24sevenoffice.CompanyService.EmailAddresses
                            Dim emailaddress As New m24sevenoffice.CompanyService.EmailAddress
                            emailaddress.Value = vou.Customer.InvoiceEmail
                            comp.EmailAddresses.Invoice = emailaddress
                        End If
                        ' Telephone maps to the work number and Phone to the mobile number. Each
                        ' container is created only when something goes into it.
                        If Not vou.Customer.Telephone = String.Empty Then
                            If comp.PhoneNumbers Is Nothing Then comp.PhoneNumbers = New m24sevenoffice.CompanyService.PhoneNumbers
                            Dim pnr As New m24sevenoffice.CompanyService.PhoneNumber
                            pnr.Value = vou.Customer.Telephone
                            comp.PhoneNumbers.Work = pnr
                        End If
                        If Not vou.Customer.Phone = String.Empty Then
                            If comp.PhoneNumbers Is Nothing Then comp.PhoneNumbers = New m24sevenoffice.CompanyService.PhoneNumbers
                            Dim pnr As New m24sevenoffice.CompanyService.PhoneNumber
                            pnr.Value = vou.Customer.Phone
                            comp.PhoneNumbers.Mobile = pnr
                        End If
                        Try
                            arrRes = CompanySoapService.SaveCompanies(New m24sevenoffice.CompanyService.Company() {comp})
                        Catch ex As Exception
                            Throw New WarningException($"24Seven returnerte feilmelding ved forsøk på å lagre kunde {vou.Customer.CustomerNo}. Feilmeldingen var {ex.Message}")
                        End Try
                        ' After a save, arrRes holds the saved company. An empty reply or a
                        ' per-company APIException stops the whole export before anything is
                        ' posted.
                        If arrRes.Length = 0 Then
                            Throw New WarningException("24Seven returnerte blankt svar ved forsøk på å lagre kunde " & vou.Customer.CustomerNo)
                        End If
                        If Not arrRes(0).APIException Is Nothing Then
                            Throw New WarningException("Kunne ikke laste opp kunden " & vou.Customer.CustomerNo & ". Feilmeldingen var: " & arrRes(0).APIException.Message)
                        End If
                    End If

                    ' arrRes(0) is either the company found by the lookup or the one just saved.
                    ' Both branches leave it usable here.
                    objEntry.CustomerId = arrRes(0).Id
                    objEntry.AccountId = arrRes(0).LedgerCustomerAccount
                    ' A ledger account of 0 is replaced with a fixed account number so that the
                    ' entry always carries a nonzero account.
                    If objEntry.AccountId = 0 Then
                        objEntry.AccountId = 1500
                    End If
                Else
                    objEntry.AccountId = vou.Account
                End If
                ' A nonzero CurrencyAmount posts the foreign amount with a rate derived from the
                ' local amount. For example, Amount 1000 and CurrencyAmount 100 give a rate of 10;
                ' with an ExchangeUnit of 100, the unit becomes 100 and the rate 1000.
                If Not vou.CurrencyAmount = 0 Then ' Foreign currency
                    objEntry.Amount = vou.CurrencyAmount
                    objEntry.CurrencyId = vou.Currency
                    objEntry.CurrencyRate = vou.Amount / vou.CurrencyAmount
                    Dim foreignCurrencyElement As DRANEVEX.Currency = GetCurrency(vou.Currency)
                    ' Find the unit (weird is ISK)
                    If foreignCurrencyElement IsNot Nothing AndAlso foreignCurrencyElement.ExchangeUnit > 0 Then
                        objEntry.CurrencyUnit = CShort(foreignCurrencyElement.ExchangeUnit)
                        objEntry.CurrencyRate *= objEntry.CurrencyUnit
                    Else
                        objEntry.CurrencyUnit = 1
                    End If
                Else
                    ' Domestic lines post BrtoAmount rounded to two decimals away from zero, while
                    ' the zero-amount skip test above looks at Amount.
                    objEntry.Amount = Math.Round(vou.BrtoAmount, 2, MidpointRounding.AwayFromZero)
                End If
                objEntry.Date = vou.VoucherDate
                objEntry.Period = 0
                objEntry.DepartmentId = vou.Department
                objEntry.Comment = vou.Description
                ' A positive InvoiceNo wins. Failing that, a line with a due date uses its
                ' VoucherNo as the reference, and otherwise the reference is left unset.
                If vou.InvoiceNo > 0 Then
                    objEntry.InvoiceReferenceNo = CStr(vou.InvoiceNo)
                ElseIf vou.DueDate.HasValue Then
                    objEntry.InvoiceReferenceNo = CStr(vou.VoucherNo)
                End If
                If vou.DueDate.HasValue Then objEntry.DueDate = vou.DueDate.Value
                objEntry.InvoiceOcr = vou.KidCode
                objEntry.ProjectId = vou.Project
                ' A positive VAT code uses its cached external code and leaves TaxNo unset when
                ' that code is empty. Code 0 uses FreeVatCode, or "0" when that is empty.
                If vou.VatCode > 0 Then
                    If Not Cache(Of Vat).GetID(vou.VatCode).ExternalVatCode = String.Empty Then
                        objEntry.TaxNo = Cache(Of Vat).GetID(vou.VatCode).ExternalVatCode
                    End If
                Else
                    If Not vou.FreeVatCode = String.Empty Then
                        objEntry.TaxNo = vou.FreeVatCode
                    Else
                        objEntry.TaxNo = CStr(0)
                    End If
                End If
                objEntries.Add(objEntry)
            Next
            ' The loop only closes a voucher when the number changes, so the last open voucher has
            ' to be closed here. It is added even when every line was skipped, which gives it no
            ' entries.
            objVoucher.Entries = objEntries.ToArray
            lstVouchers.Add(objVoucher)

            Dim objbundle As New m24sevenoffice.AccountService.Bundle
            ' Dont add to ledger. So we can edit before adding
            objbundle.BundleDirectAccounting = False
            objbundle.Vouchers = lstVouchers.ToArray
            objbundle.YearId = 0
            Dim Description As String
            ' The bundle name comes from the origin of the first voucher after sorting, together
            ' with the journal number, and is echoed in the receipt file.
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
            objbundle.Name = Description
            Dim bundleLst As New m24sevenoffice.AccountService.BundleList
            bundleLst.Bundles = New m24sevenoffice.AccountService.Bundle() {objbundle}

            bundleLst.SaveOption = 1

            Dim AccountingSoapService As New m24sevenoffice.AccountService.AccountService
            AccountingSoapService.CookieContainer = New System.Net.CookieContainer
            AccountingSoapService.CookieContainer.Add(New System.Uri(AccountingSoapService.Url), Cookie)

            ' Every response type other than Ok ends in a WarningException, and that exception is
            ' rewrapped by the outer Catch.
            Dim response As m24sevenoffice.AccountService.SaveResponse = AccountingSoapService.SaveBundleList(bundleLst)
            Select Case response.Type
                Case m24sevenoffice.AccountService.ResponsType.DataAlreadySaved
                    Throw New WarningException("24SevenOffice returnerte en feilmelding: Data allerede lagret")
                Case m24sevenoffice.AccountService.ResponsType.DublicateData
                    Throw New WarningException("24SevenOffice returnerte en feilmelding: Data eksisterer allerede")
                Case m24sevenoffice.AccountService.ResponsType.Exception
                    Throw New WarningException("24SevenOffice returnerte en feilmelding.")
                Case m24sevenoffice.AccountService.ResponsType.NotAuthenticated
                    Throw New WarningException("24SevenOffice returnerte en feilmelding: Brukernavn og passord er feil")
                Case m24sevenoffice.AccountService.ResponsType.NotSaved
                    Throw New WarningException("24SevenOffice returnerte en feilmelding: Bunt ikke lagret")
                Case m24sevenoffice.AccountService.ResponsType.SystemError
                    Throw New WarningException("24SevenOffice returnerte en feilmelding: System feilmelding")
                Case m24sevenoffice.AccountService.ResponsType.Ok
                    ' The receipt file is overwritten, not appended, and is written in code page
                    ' 1252. Any message from the service is added after a blank line.
                    Dim out As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
                    out.WriteLine("Bunt fra GaldeRel er lagret i 24SevenOffice med beskrivelsen " & Description)
                    If Not response.Description = String.Empty Then
                        out.WriteLine()
                        out.WriteLine("Melding fra 24SevenOffice:")
                        out.WriteLine(response.Description)
                    End If
                    out.Close()
                    Return FileName
                Case Else
                    Throw New WarningException("24SevenOffice returnerte en ukjent feilmelding")
            End Select
        Catch ex As Exception
            Throw New WarningException("24SevenOffice returnerte en feilmelding: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes two semicolon-separated files in code page 1252, the customer file first and then the
    ''' voucher file. The returned list holds the customer file path only when at least one customer
    ''' row was written, and always holds FileName last.
    ''' </summary>
    Private Shared Function n4bAXToDisk(FileName As String, Vouchers As List(Of Voucher)) As List(Of String)
        Dim s As New Setup()
        Dim f As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' Path.ChangeExtension adds the missing period, so a name such as export.txt becomes
        ' export._Cus.txt. This file is created even when no customer rows follow.
        Dim fCus As New IO.StreamWriter(IO.Path.ChangeExtension(FileName, "_Cus.txt"), False, System.Text.Encoding.GetEncoding(1252))
        Dim CustomerCreated As Boolean = False

        ' Gives amounts a dot as the decimal separator with no grouping, regardless of the current
        ' culture. For example, 1234.5 is written as 1234.50.
        Dim NumberFormat As New System.Globalization.NumberFormatInfo
        NumberFormat.NumberDecimalDigits = 2
        NumberFormat.NumberDecimalSeparator = "."
        NumberFormat.NumberGroupSeparator = String.Empty
        NumberFormat.NegativeSign = "-"

        Dim lstCustomerNo As New List(Of Integer)
        For Each vou In Vouchers
            ' Writes one CT01 row per distinct customer number. Vouchers without a customer, and
            ' repeated numbers, are skipped.
            If vou.Customer Is Nothing OrElse lstCustomerNo.Contains(vou.Customer.CustomerNo) Then Continue For
            lstCustomerNo.Add(vou.Customer.CustomerNo)
            fCus.Write("CT01")
            fCus.Write(";")
            fCus.Write(vou.Customer.CustomerNo)
            fCus.Write(";")
            ' The invoice-customer column stays empty unless that customer number is positive.
            If vou.Customer.InvoiceCustomer.CustomerNo > 0 Then
                fCus.Write(vou.Customer.InvoiceCustomer.CustomerNo)
            End If
            fCus.Write(";")
            fCus.Write(vou.Customer.Name)
            fCus.Write(";")
            fCus.Write(vou.Customer.MailingAddress)
            fCus.Write(";")
            fCus.Write(vou.Customer.MailingAddress2)
            fCus.Write(";")
            fCus.Write(vou.Customer.MailingZip)
            fCus.Write(";")
            fCus.Write(vou.Customer.MailingCity)
            fCus.Write(";")
            ' Passing the country as Object makes the writer output its ToString text.
            fCus.Write(CObj(vou.Customer.MailingCountry))
            fCus.Write(";")
            fCus.Write(vou.Customer.Telephone)
            fCus.Write(";")
            fCus.Write(vou.Customer.Phone)
            fCus.Write(";")
            fCus.Write(vou.Customer.Telefax)
            fCus.Write(";")
            fCus.Write(vou.Customer.Email)
            fCus.Write(";")
            fCus.Write(vou.Customer.CompanyNo)
            fCus.Write(";")
            ' Empty fields keep their column positions, so the fields after them stay aligned even
            ' though nothing is exported for them.
            fCus.Write(";") 'Division
            fCus.Write(";") 'Language
            fCus.Write(";") 'Blocked
            fCus.Write(vou.Customer.Currency.ISO)
            fCus.Write(";") 'PaymentDueDays
            fCus.Write(";") 'PaymentConditions
            fCus.Write(vou.Customer.Contact)
            fCus.WriteLine()
            CustomerCreated = True
        Next
        fCus.Close()

        ' Uses the same skip rule as the SOAP export, so lines with a negative VAT code or an
        ' amount that rounds to zero produce no row.
        For Each vou In Vouchers
            If vou.VatCode < 0 OrElse Math.Round(vou.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For '' VatCode < 0 means this voucher should not be in the export
            Dim currency As Currency = GetCurrency(vou.Currency)
            ' The first column marks customer lines with "K" and all other lines with "F"; Account
            ' follows as written.
            If vou.AccountType = AccountTypeEnum.Customer Then
                f.Write("K")
            Else
                f.Write("F")
            End If
            f.Write(";")
            f.Write(vou.Account)
            f.Write(";")
            f.Write(vou.Description)
            f.Write(";")
            ' When the currency lookup returns Nothing, the gross amount is written as NOK.
            ' Otherwise the foreign amount and its ISO code are written.
            If currency Is Nothing Then
                f.Write(vou.BrtoAmount.ToString("0.00", NumberFormat)) 'Beløp
                f.Write(";")
                f.Write("NOK") 'Valuta
            Else
                f.Write(vou.CurrencyAmount.ToString("0.00", NumberFormat)) 'Valutabeløp
                f.Write(";")
                f.Write(currency.ISO) 'Valutakode
            End If
            f.Write(";")
            ' VAT code 0 writes FreeVatCode as it stands. Other codes write their cached external
            ' code, or the raw code number when the external code is empty.
            If vou.VatCode = 0 Then
                f.Write(vou.FreeVatCode) 'MvaKode
            Else
                If Not Cache(Of Vat).GetID(vou.VatCode).ExternalVatCode = String.Empty Then
                    f.Write(Cache(Of Vat).GetID(vou.VatCode).ExternalVatCode) 'MvaKode
                Else
                    f.Write(vou.VatCode)
                End If
            End If
            f.Write(";")
            ' Department, project and object are only written when positive, and otherwise leave
            ' an empty field.
            If vou.Department > 0 Then
                f.Write(vou.Department) 'Avdeling
            End If
            f.Write(";")
            If vou.Project > 0 Then
                f.Write(vou.Project) 'Prosjekt
            End If
            f.Write(";")
            If vou.AcObject > 0 Then
                f.Write(vou.AcObject) 'Objekt
            End If
            f.Write(";")
            ' Dates are written as day, month and four-digit year with no separators.
            f.Write(vou.VoucherDate.ToString("ddMMyyyy")) 'Dato
            f.Write(";")
            f.Write(vou.VoucherNo) 'Bilagsnr
            f.Write(";")
            ' Both branches emit the same number of separators. A line with a due date writes
            ' VoucherNo as the invoice number followed by the due date, and a line without one
            ' writes two empty fields.
            If vou.DueDate.HasValue Then
                f.Write(vou.VoucherNo) 'Fakturanr
                f.Write(";")
                f.Write(vou.DueDate.Value.ToString("ddMMyyyy")) 'Forfallsdato
            Else
                f.Write(";") 'Fakturanr
            End If
            f.Write(";")
            If Not vou.KidCode Is Nothing Then
                f.Write(vou.KidCode) 'kid
            End If
            f.Write(";")
            ' The rate and currency-amount columns appear only for lines whose currency was found,
            ' so those rows have two more fields. The rate is per 100 units: Amount 1050 and
            ' CurrencyAmount 100 give 1050.00, and a zero CurrencyAmount writes 0.
            If Not currency Is Nothing Then
                If Not vou.CurrencyAmount = 0 Then
                    f.Write(((vou.Amount / vou.CurrencyAmount) * 100).ToString("n", NumberFormat)) 'Kurs
                Else
                    f.Write(0) 'Kurs
                End If
                f.Write(";")
                f.Write(vou.CurrencyAmount.ToString("n", NumberFormat)) 'Valutabeløp
            End If
            f.WriteLine()
        Next
        f.Close()

        Dim lstFiles As New List(Of String)
        ' The customer file path is listed only when at least one customer row was written, and
        ' FileName always comes last.
        If CustomerCreated Then lstFiles.Add(IO.Path.ChangeExtension(FileName, "_Cus.txt"))
        lstFiles.Add(FileName)
        Return lstFiles
    End Function

End Class
