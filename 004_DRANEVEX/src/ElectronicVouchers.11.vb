' Turns a list of vouchers into three kinds of accounting output: a fixed-width text file, a
' semicolon-separated file with a client section followed by a voucher section, and entries posted
' as one batch to an e-conomic cash book followed by a short text report. All three shared
' functions apply the same filter, skipping vouchers with a negative VAT code or an amount that
' rounds to zero at two decimals, and read voucher series, VAT mappings and currencies from setup
' and cache helpers. The e-conomic and semicolon exports sort the caller's list in place first, so
' the caller sees it reordered afterwards. The e-conomic path also reads the first voucher after
' sorting, so it needs a non-empty list.
Imports System.IO
Imports System.Text
Imports PELLANOR
Imports Economic.Api
Imports Economic.Api.Data
Imports DRANEVEX.Enums

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Writes one fixed-width line per qualifying voucher, preceded by a customer line whenever the
    ''' voucher carries a customer, and returns the path actually written, which always ends in .txt
    ''' whatever extension was passed. Column positions in the trailing comments come from the
    ''' running total of widths, so every Write must keep its exact length; changing one width
    ''' shifts every later field.
    ''' </summary>
    Private Shared Function FormulaToDisk(ByVal FileName As String, ByVal Vouchers As List(Of DRANEVEX.Voucher)) As String
        Dim Setup As New DRANEVEX.Setup
        ' Fixes the decimal separator to '.' with no grouping, so amounts come out the same
        ' whatever the machine's culture; the custom formats below place the sign themselves.
        Dim nfi As New Globalization.NumberFormatInfo
        nfi.NumberDecimalDigits = 2
        nfi.NumberDecimalSeparator = "."
        nfi.NumberGroupSeparator = String.Empty
        nfi.NegativeSign = "-"
        nfi.NumberNegativePattern = 3
        ' For example, journal.dat becomes journal.txt, and that new path is what gets written and
        ' returned.
        FileName = Path.ChangeExtension(FileName, ".txt")
        ' Code page 1252 gives one byte per character, so Norwegian letters in text fields do not
        ' change the byte width of the columns.
        Dim Output As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))
        For Each Voucher In Vouchers
            ' Filter shared by all three exports: negative VAT codes are skipped, and so are
            ' amounts that round to zero; e.g. 0.004 rounds to 0.00 and is skipped, while 0.005
            ' rounds away from zero to 0.01 and is kept.
            If Voucher.VatCode >= 0 AndAlso Decimal.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                ' The customer line is written for every qualifying voucher that has a customer,
                ' so one customer can appear several times in this file; it starts with '@' and
                ' the same post number, then five 40-character text fields and blank padding.
                If Voucher.Customer IsNot Nothing Then
                    Output.Write("@")
                    Output.Write("06  ")
                    Output.Write("KU")
                    Output.Write(Space(12))
                    ' PadRight followed by Substring makes each text exactly 40 characters: a
                    ' 12-character name gets 28 trailing spaces, and a 55-character name is cut to
                    ' its first 40.
                    Output.Write(Voucher.Customer.Name.PadRight(40).Substring(0, 40))
                    Output.Write(Voucher.Customer.MailingAddress.PadRight(40).Substring(0, 40))
                    Output.Write(Voucher.Customer.MailingAddress2.PadRight(40).Substring(0, 40))
                    ' Zip and city share one field; e.g. '1234' and 'Town' give '1234 Town' padded
                    ' to 40.
                    Output.Write((Voucher.Customer.MailingZip & " " & Voucher.Customer.MailingCity).PadRight(40).Substring(0, 40))
                    Output.Write(Voucher.Customer.MailingCountry.Name.PadRight(40).Substring(0, 40))
                    Output.Write(Space(16))
                    Output.Write(Space(16))
                    Output.Write(Space(30))
                    Output.WriteLine(Space(35))
                End If
                Output.Write("06  ")            'Postnr  1- 2 Num Fast 06
                Output.Write("02")                          'Felt nr 2 Num Fast 02
                Output.Write(Voucher.VoucherDate.Year.ToString("00"))         'Årstall 2-4 Num  Lenge 2
                ' Series choice: customer vouchers use the credit-note series when the amount is
                ' negative and the invoice series otherwise (an amount of exactly zero never
                ' reaches here because of the filter); every other account type uses the general
                ' series. Each setting is padded or cut to 2 characters.
                If Voucher.AccountType = AccountTypeEnum.Customer Then
                    If Voucher.Amount < 0 Then
                        Output.Write(Setup.VoucherTypeCreditNote.PadRight(2).Substring(0, 2))
                    Else
                        Output.Write(Setup.VoucherTypeInvoice.PadRight(2).Substring(0, 2))
                    End If
                Else
                    Output.Write(Setup.VoucherTypeGeneral.PadRight(2).Substring(0, 2))      'Bilagsserie Serie_Nr 4-5 Alfa Lenge 2
                End If
                ' Six-digit zero-padded number, e.g. 42 becomes 000042; a number above 999999
                ' prints in full and widens the line.
                Output.Write(Voucher.VoucherNo.ToString("000000"))      'Bilagsnr Serie_Nr  6-11 Num  Lenge 6
                Output.Write(Voucher.VoucherDate.ToString("yyMMdd"))        'Dato 12-17 Num Velgbar Lenge 6
                ' Customer vouchers leave the ledger account field blank; their account number
                ' goes into columns 220-231 further on instead.
                If Voucher.AccountType = AccountTypeEnum.Customer Then
                    Output.Write(Space(12)) '18-29 Num  Lenge 12
                Else
                    Output.Write(Voucher.Account.ToString.PadRight(12)) '18-29 Num  Lenge 12
                End If
                Output.Write(Voucher.Department.ToString.PadRight(12).Substring(0, 12)) '30-41 Num  Lenge 12
                Output.Write(Space(12)) '42-53 Num  Lenge 12
                Output.Write(Space(12)) '54-65 Num  Lenge 12
                Output.Write(Space(12)) '66-77 Num  Lenge 12
                Output.Write(Space(12)) '78-89 Num  Lenge 12
                Output.Write(Space(12)) '90-101 Num Lenge 12
                ' Account 3140 alone gets the fixed text 980 in columns 102-113; every other
                ' account leaves these columns blank.
                If Voucher.Account = 3140 Then
                    Output.Write("980".PadRight(12)) '102-113 Alfa Lenge 12
                Else
                    Output.Write(Space(12))
                End If
                Output.Write(Space(12)) '114-125 Alfa Lenge 12
                ' Cash-paid invoices never carry a VAT code. Otherwise a positive internal code is
                ' mapped to the cached VAT record's external code, a free-text code is used when
                ' the internal code is 0, and the field stays blank when neither exists.
                If Voucher.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
                    Output.Write(Space(2))
                Else
                    If Voucher.VatCode > 0 Then
                        Output.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.PadRight(2).Substring(0, 2))     'MVA kode 126-127 Num 
                    ElseIf Voucher.FreeVatCode <> String.Empty Then
                        Output.Write(Voucher.FreeVatCode.PadRight(2).Substring(0, 2))
                    Else
                        Output.Write(Space(2))
                    End If
                End If
                ' GetCurrency picks between two layouts: with a currency record, the currency code
                ' and foreign amount fill 128-147 and the base amount fills 250-265; without one,
                ' the code is blank, the base amount sits in 132-147 and 250-265 is blank.
                Dim Currency As Currency = GetCurrency(Voucher.Currency)
                If Currency IsNot Nothing Then
                    Output.Write(Currency.AccountingCurrencyCode.ToString.PadRight(4).Substring(0, 4))    '128-131 Num
                    ' Both format sections give 17 characters with the sign trailing: 1234.5 gives
                    ' 00000000001234.50 and -1234.5 gives 0000000001234.50-, because the negative
                    ' section has one fewer zero to make room for the minus.
                    Output.Write(Voucher.CurrencyAmount.ToString("00000000000000.00;0000000000000.00-", nfi)) '132-147 Num Lenge 16
                Else
                    Output.Write(Space(4))  '128-131 Num
                    Output.Write(Voucher.BrtoAmount.ToString("00000000000000.00;0000000000000.00-", nfi))   '132-147 Num Lenge 16
                End If
                Output.Write(Space(17))  '148-164 Num  Lenge 17
                Output.Write(Space(17))
                Output.Write(Space(17))
                Output.Write("VI")  '182-183 Alfa Lenge 2
                ' Description is padded or cut to exactly 30 characters.
                Output.Write(Voucher.Description.PadRight(30).Substring(0, 30)) '184-213 Alfa Lenge 30
                Output.Write("ALTALIO ") 'Kildekjennbetegning 214-217 Alfa Lenge 4
                ' Customer vouchers carry the account number as customer reference, plus the
                ' invoice number when it is positive; for other accounts all 26 characters are
                ' blank, so the line keeps its width.
                If Voucher.AccountType = AccountTypeEnum.Customer Then
                    Output.Write("KU")  '218-219 Alfa Lenge 2
                    Output.Write(Voucher.Account.ToString.PadRight(12).Substring(0, 12)) '220-231 Num Lenge 12
                    If Voucher.InvoiceNo > 0 Then
                        Output.Write(Voucher.InvoiceNo.ToString.PadRight(12).Substring(0, 12)) '232-243 Num Lenge 12
                    Else
                        Output.Write(Space(12)) '232-243 Num Lenge 12
                    End If
                Else
                    Output.Write(Space(2))  '218-219 Alfa Lenge 2
                    Output.Write(Space(12))   '220-231 Num Lenge 12
                    Output.Write(Space(12)) '232-243 Num Lenge 12
                End If
                ' Due date as yyMMdd, or six spaces when absent, so the following columns do not
                ' shift.
                If Voucher.DueDate.HasValue Then
                    Output.Write(Voucher.DueDate.Value.ToString("yyMMdd")) '244-249 Num Lenge 6
                Else
                    Output.Write(Space(6))
                End If
                If Currency IsNot Nothing Then
                    ' This second amount field has one fewer zero in each section, giving 16
                    ' characters: 1234.5 gives 0000000001234.50 and -1234.5 gives
                    ' 000000001234.50-.
                    Output.Write(Voucher.BrtoAmount.ToString("0000000000000.00;000000000000.00-", nfi)) '250-265 Num Lenge 16
                Else
                    Output.Write(Space(16))
                End If
                Output.Write(Space(2))  '286-287 Alfa Lenge 2
                Output.Write(Space(30))  '288-317 Alfa Lenge 30
                ' A missing KidCode gives 30 spaces; a present one is padded or cut to 30.
                If Voucher.KidCode IsNot Nothing Then
                    Output.Write(Voucher.KidCode.PadRight(30).Substring(0, 30))  '318-347 Num Lenge 30
                Else
                    Output.Write(Space(30))  '318-347 Num Lenge 30
                End If
                Output.Write(Space(2))  '348-349 Num Lenge 2
                Output.Write(Space(6))  '350-355 Num Lenge 6
                ' Trailing blank fields pad the record to its full length before the line break.
                Output.Write(Space(60))
                Output.Write(Space(16))
                Output.Write(Space(4))
                Output.Write(Space(4))
                Output.WriteLine()
            End If
        Next
        Output.Close()
        Return FileName
    End Function

    ''' <summary>
    ''' Posts the qualifying vouchers to the e-conomic cash book found by name, creating or updating
    ''' debtors along the way, then writes a text report to FileName unchanged and returns that
    ''' path. Entries are collected and sent in one CreateFromDataArray call after the loop, whereas
    ''' debtor creates and updates are issued as the loop reaches each customer voucher.
    ''' </summary>
    Private Shared Function SendToeconomic(ByVal FileName As String, ByVal vouchers As List(Of DRANEVEX.Voucher), ByVal JournalNo As Integer, ByVal Username As String, ByVal Password As String, ByVal AgreementNo As Integer) As String
        Dim Setup As New DRANEVEX.Setup
        Dim i As Integer
        ' TryParse leaves 0 when a series setting is not numeric, so a blank, non-numeric or zero
        ' setting falls back to 6, 2 and 4 respectively.
        Integer.TryParse(Setup.VoucherTypeGeneral, i)
        Dim j As Integer
        Integer.TryParse(Setup.VoucherTypeInvoice, j)
        Dim k As Integer
        Integer.TryParse(Setup.VoucherTypeCreditNote, k)
        If i = 0 Then i = 6
        If j = 0 Then j = 2
        If k = 0 Then k = 4

        ' Sorts the caller's list in place using Voucher's own comparison; vouchers(0) is read
        ' after this sort, and an empty list fails at that point.
        vouchers.Sort()

        Dim session As New Economic.Api.EconomicSession("Galderel/3.1 (http://www.vendor.example; post@vendor.example) SDK/1.4.22")
        Try
            ' Agreement number 0 together with an empty password selects token login with Username
            ' as the first token; any other combination logs in with agreement, user and password.
            If AgreementNo = 0 AndAlso String.IsNullOrEmpty(Password) Then
                session.ConnectWithToken(Username, "ECONOMIC_APP_SECRET_TOKEN")
            Else
                session.Connect(AgreementNo, Username, Password)
            End If
        Catch ex As Economic.Api.Exceptions.AuthenticationException
            Throw New ComponentModel.WarningException("Feil brukernavn eller passord for e-conomic (" & ex.Message & ")")
        Catch ex As Exception
            Throw New ComponentModel.WarningException("Ukjent feil fra e-conomic (" & ex.Message & ")")
        End Try

        Dim VoucherNo As Integer = vouchers(0).VoucherNo

        ' The cash book must already exist under this exact name; when it does not, the session is
        ' closed before throwing, so no connection is left open.
        Dim CashBook As Economic.Api.ICashBook = session.CashBook.FindByName("GaldeRel")
        If CashBook Is Nothing Then
            session.Disconnect()
            Throw New ComponentModel.WarningException("Fant ikke kassekladden ""GaldeRel""" & vbCr & vbCr &
                                                      "Opprett denne i e-conomic og kjør kopi av journalen med overføring")
        End If

        Dim CashBookEntryDatas As New List(Of Economic.Api.Data.ICashBookEntryData)
        ' Base currency and the first debtor group, payment term and template collection are read
        ' once and reused for every debtor created below; if any of these lists is empty, the (0)
        ' index fails.
        Dim Company As Economic.Api.ICompany = session.Company.Get()
        Dim BaseCurrency As Economic.Api.ICurrency = Company.BaseCurrency
        Dim DebitorGroup As IDebtorGroup = session.DebtorGroup.GetAll()(0)
        Dim TermOfPayment As ITermOfPayment = session.TermOfPayment.GetAll()(0)
        Dim TemplateCollection As ITemplateCollection = session.TemplateCollection.GetAll()(0)

        For Each Voucher In vouchers

            ' Same filter as the fixed-width export, so both outputs skip the same vouchers.
            If Voucher.VatCode >= 0 AndAlso Decimal.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                Dim CashBookEntryData As Economic.Api.Data.ICashBookEntryData

                ' Customer vouchers become debtor entries. With a customer record, the debtor is
                ' looked up by customer number and either created in the domestic VAT zone with
                ' the defaults read above, or has its address, e-mail, country and VAT number
                ' overwritten from the record.
                If Voucher.AccountType = AccountTypeEnum.Customer Then
                    Dim Debtor As Economic.Api.IDebtor
                    If Voucher.Customer IsNot Nothing Then
                        Debtor = session.Debtor.FindByNumber(Voucher.Customer.CustomerNo)
                        If Debtor Is Nothing Then
                            Dim DebtorData As Economic.Api.Data.IDebtorData
                            DebtorData = session.DebtorData.Create(Voucher.Customer.CustomerNo, DebitorGroup, Voucher.Customer.Name, Economic.Api.VatZone.Domestic)

                            DebtorData.Address = Voucher.Customer.MailingAddress
                            DebtorData.City = Voucher.Customer.MailingCity
                            DebtorData.Email = Voucher.Customer.Email
                            DebtorData.PostalCode = Voucher.Customer.MailingZip
                            DebtorData.Country = Voucher.Customer.MailingCountry.Name

                            ' Currency, payment term, layout and accessibility are set only when
                            ' the debtor is created; updates leave these as they already are in
                            ' e-conomic.
                            DebtorData.Currency = BaseCurrency
                            DebtorData.VatNumber = Voucher.Customer.CompanyNo
                            DebtorData.TermOfPayment = TermOfPayment
                            DebtorData.Layout = TemplateCollection
                            DebtorData.IsAccessible = True
                            Debtor = session.Debtor.CreateFromData(DebtorData)
                        Else
                            Dim DebtorData As Economic.Api.Data.IDebtorData = session.DebtorData.GetData(Debtor)
                            DebtorData.Address = Voucher.Customer.MailingAddress
                            DebtorData.City = Voucher.Customer.MailingCity
                            DebtorData.Email = Voucher.Customer.Email
                            DebtorData.PostalCode = Voucher.Customer.MailingZip
                            DebtorData.Country = Voucher.Customer.MailingCountry.Name
                            DebtorData.VatNumber = Voucher.Customer.CompanyNo
                            session.Debtor.UpdateFromData(DebtorData)
                        End If
                    Else
                        ' Without a customer record, the voucher's account is used as the debtor
                        ' number, and an unknown number gets a bare debtor whose name marks it as
                        ' lacking data.
                        Debtor = session.Debtor.FindByNumber(Voucher.Account)
                        If Debtor Is Nothing Then Debtor = session.Debtor.Create(Voucher.Account, Nothing, "Mangler data fra GaldeRel", Economic.Api.VatZone.Domestic)
                    End If
                    CashBookEntryData = session.CashBookEntryData.Create(Economic.Api.CashBookEntryType.Customer, CashBook, Debtor, Nothing, Nothing, Nothing)
                    ' The voucher number is reused as the debtor invoice number.
                    CashBookEntryData.DebtorInvoiceNumber = Voucher.VoucherNo
                Else
                    ' Ledger accounts are never created here: a missing one closes the session and
                    ' aborts the export, and because the batch is sent only after the loop, none
                    ' of this call's entries are posted.
                    Dim Account As IAccount = session.Account.FindByNumber(Voucher.Account)
                    If Account Is Nothing Then
                        session.Disconnect()
                        Throw New ComponentModel.WarningException("Kontoen " & Voucher.Account & " mangler i e-conomic. Opprett den og prøv på nytt")
                    End If
                    CashBookEntryData = session.CashBookEntryData.Create(Economic.Api.CashBookEntryType.Cash, CashBook, Nothing, Nothing, Account, Nothing)
                    ' A VAT account is attached only when the internal code is positive and maps
                    ' to a non-empty external code; otherwise the entry has no VAT account.
                    If Voucher.VatCode > 0 AndAlso Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                        CashBookEntryData.VatAccount = session.VatAccount.FindByVatCode(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                    End If

                End If
                CashBookEntryData.VoucherNumber = Voucher.VoucherNo
                CashBookEntryData.Date = Voucher.VoucherDate
                ' AmountDefaultCurrency always gets the base amount. Amount gets the foreign
                ' amount and the currency found by code when the voucher has one; otherwise it
                ' gets the base amount again with the base currency. In VB a Nothing currency
                ' compares equal to String.Empty, so it also takes the base branch.
                CashBookEntryData.AmountDefaultCurrency = Voucher.BrtoAmount
                If Voucher.Currency <> String.Empty Then
                    CashBookEntryData.Currency = session.Currency.FindByCode(Voucher.Currency)
                    CashBookEntryData.Amount = Voucher.CurrencyAmount
                Else
                    CashBookEntryData.Currency = BaseCurrency
                    CashBookEntryData.Amount = Voucher.BrtoAmount
                End If
                ' Zero or negative department numbers skip the lookup, and a failed lookup is
                ' swallowed, leaving the entry without a department instead of stopping the
                ' export.
                If Voucher.Department > 0 Then
                    Try
                        CashBookEntryData.Department = session.Department.FindByNumber(Voucher.Department)
                    Catch ex As Exception
                    End Try
                End If
                CashBookEntryData.DueDate = Voucher.DueDate
                ' Unlike the department lookup, a failing project lookup is not caught and stops
                ' the export before anything is posted.
                If Voucher.Project > 0 Then
                    CashBookEntryData.Project = session.Project.FindByNumber(Voucher.Project)
                End If
                CashBookEntryData.Text = Voucher.Description

                CashBookEntryDatas.Add(CashBookEntryData)

            End If

        Next

        ' One call sends every collected entry; if no voucher passed the filter, an empty array is
        ' sent.
        session.CashBookEntry.CreateFromDataArray(CashBookEntryDatas.ToArray)
        Dim Text As String
        ' The report heading depends on the first voucher's origin after sorting, with JournalNo
        ' appended; any origin not listed gets the generic heading.
        Select Case vouchers(0).VoucherOrigin
            Case VoucherOriginEnum.CashJournal
                Text = "ALTALIO kassejournal " & JournalNo
            Case VoucherOriginEnum.InvoiceJournal
                Text = "ALTALIO fakturajournal " & JournalNo
            Case VoucherOriginEnum.WebJournal
                Text = "ALTALIO webjournal " & JournalNo
            Case Else
                Text = "ALTALIO journal " & JournalNo
        End Select

        ' The report goes to FileName exactly as passed, without the .txt change the file exports
        ' make, and overwrites any existing file.
        Dim Output As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        Output.WriteLine(Text)

        Output.WriteLine()
        Output.WriteLine("Data sendt til e-conomic")

        session.Disconnect()
        Output.Close()

        Return FileName
    End Function


    Private Shared Function RalrenorToDisk(ByVal FileName As String, ByVal Vouchers As List(Of DRANEVEX.Voucher)) As String
        Dim Setup As New DRANEVEX.Setup
        FileName = Path.ChangeExtension(FileName, ".txt")
        Dim Output As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))
        Vouchers.Sort()
        ' Tracks whether the @CLIENT header is out, so it is written once, just before the first
        ' customer record, and not at all when no voucher has a customer.
        Dim ClientWritten As Boolean
        Dim nfi As New Globalization.NumberFormatInfo
        nfi.NumberDecimalDigits = 2
        nfi.NumberDecimalSeparator = "."
        nfi.NumberGroupSeparator = String.Empty
        nfi.NegativeSign = "-"
        ' Holds the customer IDs already written, so a customer shared by many vouchers is written
        ' once, at its first voucher in sort order. This pass does not apply the VAT and amount
        ' filter used for voucher records.
        Dim CustomerIDs As New List(Of Integer)
        For Each Voucher In Vouchers
            If Voucher.Customer IsNot Nothing AndAlso CustomerIDs.Contains(Voucher.Customer.ID) = False Then
                CustomerIDs.Add(Voucher.Customer.ID)
                Dim Fields As New List(Of String)
                ' Ten data fields (the fifth left blank) are followed by 147 empty fields, 157 in
                ' all; positions are fixed by order, so adding or removing a field shifts every
                ' later one.
                Fields.Add(Voucher.Customer.CustomerNo)
                Fields.Add(Voucher.Customer.Name)
                Fields.Add(Voucher.Customer.MailingAddress)
                Fields.Add(Voucher.Customer.MailingAddress2)
                Fields.Add(String.Empty)
                Fields.Add(Voucher.Customer.MailingZip & " " & Voucher.Customer.MailingCity)
                Fields.Add(Voucher.Customer.Telephone)
                Fields.Add(Voucher.Customer.Phone)
                Fields.Add(Voucher.Customer.Telefax)
                Fields.Add(Voucher.Customer.CompanyNo)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)

                If ClientWritten = False Then
                    Output.WriteLine("@CLIENT")
                    ClientWritten = True
                End If
                ' The record is handed to MakeFields with ';' as the separator.
                Output.WriteLine(MakeFields(Fields, ";"c))

            End If
        Next
        ' i numbers the lines within a voucher. It restarts at 1 when the voucher number differs
        ' from the previous qualifying voucher and counts up otherwise, e.g. numbers 10, 10, 11
        ' give 1, 2, 1. Equal numbers that are not adjacent after sorting restart at 1, and since
        ' i starts at 0, a first voucher numbered 0 still gets 1.
        Dim i As Integer
        Dim LastVoucherNo As Integer
        ' The @VOUCHER header is written even when no voucher qualifies.
        Output.WriteLine("@VOUCHER")
        For Each Voucher In Vouchers
            If Voucher.VatCode >= 0 AndAlso Decimal.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                If Voucher.VoucherNo <> LastVoucherNo Then
                    i = 1
                    LastVoucherNo = Voucher.VoucherNo
                Else
                    i += 1
                End If
                Dim Fields As New List(Of String)
                ' Integer values go into this string list through VB's implicit conversion to
                ' text.
                Fields.Add(Voucher.VoucherNo)
                Fields.Add(i)
                ' The voucher date, then today's date, both as ddMMyy.
                Fields.Add(Voucher.VoucherDate.ToString("ddMMyy"))
                Fields.Add(Now.Date.ToString("ddMMyy"))
                Fields.Add("#000")
                Fields.Add("#000")
                Fields.Add(Voucher.Description)
                ' Default decimal formatting, using the '.' separator from nfi whatever the
                ' culture; the amount keeps its own scale and a leading minus.
                Fields.Add(Voucher.BrtoAmount.ToString(nfi))
                Fields.Add(String.Empty)
                Fields.Add(Voucher.Account)
                Fields.Add(String.Empty)
                Fields.Add(String.Empty)
                ' VAT field: a positive code uses the cached external code, or the internal number
                ' itself when that code is empty. Code 0, the only non-positive code that passes
                ' the filter, uses the free-text code, or 0 when there is none.
                If Voucher.VatCode > 0 Then
                    If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                        Fields.Add(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                    Else
                        Fields.Add(Voucher.VatCode)
                    End If
                Else
                    If Voucher.FreeVatCode <> String.Empty Then
                        Fields.Add(Voucher.FreeVatCode)
                    Else
                        Fields.Add(0)
                    End If
                End If
                Fields.Add("GaldeRel")
                Output.WriteLine(MakeFields(Fields, ";"c))
            End If
        Next

        Output.Close()
        Return FileName
    End Function

End Class
