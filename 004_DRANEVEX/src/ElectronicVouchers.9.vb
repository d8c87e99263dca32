' Turns a journal's vouchers into postings for two online accounting services and into fixed-width
' files for a contracting package. Each of the three shared functions uses the same filter: it
' skips lines with a negative VAT code or an amount that rounds to zero, then maps what remains.
' The UniMicro path connects and picks a company. It then resolves customer, account, VAT and
' dimension IDs for each line, groups the lines into journal entries and posts them all in one
' call. The VismaEAccounting path first checks every line against freshly loaded reference data,
' then posts one voucher per voucher number, each followed by its customer ledger items. The
' contracting path writes a customer file and a posting file side by side.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports PELLANOR
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports RestSharp
Imports RestSharp.Serialization.Json
Imports System.Net.Mail

Partial Public Class ElectronicVouchers

#Region "Private functions"


  ''' <summary>
  ''' Posts the vouchers through the UniMicro client and returns Nothing. Failures surface as
  ''' WarningException carrying the client's LastErrorMessage, and FileName is not used. The list
  ''' must be non-empty, since vouchers(0) supplies the starting voucher number and the origin used
  ''' in every entry description.
  ''' </summary>
  Private Shared Function SendToUniMicro(FileName As String, vouchers As List(Of Voucher), JournalNo As Integer, Username As String, Password As String, queryParameters As String) As String

    Dim uniClient As New UniMicro
    ' Connect returns Nothing on failure and an empty string when there is nothing new to store;
    ' any other value is saved as the journal username.
    Dim username1 As String = uniClient.Connect(Username)
    If username1 Is Nothing Then
      Throw New WarningException("Kunne ikke koble til Uni Economy (" & uniClient.LastErrorMessage & ")")
    ElseIf username1 = String.Empty Then
      'Do nothing
    Else
      Setup.UpdateAccountingJournalUsername(username1)
    End If

    ' createInvoice switches grouping from one entry for the whole batch to one entry per voucher
    ' number.
    Dim createInvoice As Boolean = False
    Dim dict As New Dictionary(Of String, String)
    Dim appSetup As New Setup
    Dim hasAction As Boolean = False
    If Not String.IsNullOrWhiteSpace(queryParameters) Then
      ' Parses a query string such as "action=book-journal-entries-create-invoices&foo" into
      ' {action: that value, foo: ""}. Keys and values are trimmed and lowercased, and a repeated
      ' key makes Dictionary.Add throw.
      Dim queryParameterList As String() = queryParameters.Split("&"c)
      For Each queryParam In queryParameterList
        Dim ar() = queryParam.Split("="c)
        If Not String.IsNullOrWhiteSpace(ar(0)) Then
          If ar(0).Trim.ToLower = "action" Then
            hasAction = True
          End If
          If ar.Length > 1 Then
            dict.Add(ar(0).Trim.ToLower, ar(1).Trim.ToLower)
            ' The invoice-creating action first asks the client to accept this system's invoice
            ' numbers, and the batch stops if that fails.
            If ar(1).Trim.ToLower = "book-journal-entries-create-invoices" Then
              createInvoice = True
              If Not uniClient.ActivateCustomInvoiceNo Then
                Throw New WarningException("Kunne ikke angi at Unimicro skulle bruke Galderel sitt fakturanr")
              End If
            End If
          Else
            dict.Add(ar(0).Trim.ToLower, String.Empty)
          End If
        End If
      Next
    End If

    ' Without an explicit action, the PostVat setting chooses between booking the entries and
    ' saving them as drafts.
    If Not hasAction Then
      If appSetup.PostVat Then
        dict.Add("action", "book-journal-entries")
      Else
        dict.Add("action", "save-journal-entries-as-draft")
      End If
    End If

    ' A single accessible company is used directly. With several, the one whose organisation
    ' number matches the setup's is chosen, comparing digits only, so "123 456 789" matches
    ' "123456789".
    Dim companies As List(Of UniMicro.Company) = uniClient.GetCompanies
    If companies Is Nothing Then
      Throw New WarningException("Fant ingen firmaer å koble til (" + uniClient.LastErrorMessage + ")")
    ElseIf companies.Count = 1 Then
      uniClient.SetCompanyKey(companies(0).Key)
    ElseIf companies.Count > 1 Then
      Dim found As Boolean
      For Each company In companies
        If UBL.GetOnlyDigits(company.OrganizationNumber) = UBL.GetOnlyDigits(appSetup.CompanyNo) Then
          uniClient.SetCompanyKey(company.Key)
          found = True
          Exit For
        End If
      Next
      If Not found Then
        Throw New WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({0})", UBL.GetOnlyDigits(appSetup.CompanyNo)))
      End If
    Else
      Throw New WarningException("Bruker hadde ikke tilgang til noen firmaer")
    End If

    Dim lstEntries As New List(Of UniMicro.VoucherEntry)
    Dim entry As New UniMicro.VoucherEntry
    ' The entry title comes from the first voucher's origin, and later entries reuse that same
    ' origin, so the whole batch is treated as one origin.
    Select Case vouchers(0).VoucherOrigin
      Case VoucherOriginEnum.CashJournal
        entry.Description = "Kassejournal " & JournalNo
      Case VoucherOriginEnum.InvoiceJournal
        entry.Description = "Fakturajournal " & JournalNo
      Case VoucherOriginEnum.WebJournal
        entry.Description = "Webjournal " & JournalNo
    End Select
    lstEntries.Add(entry)
    ' Starting from the first voucher's number keeps the first voucher in the entry just created.
    Dim lastVoucherNo As Integer = vouchers(0).VoucherNo
    For Each item In vouchers
      ' Skips lines with a negative VAT code and amounts that round to zero. For example, 0.004
      ' becomes 0.00 and is dropped, while 0.005 rounds away from zero to 0.01 and is kept.
      If item.VatCode >= 0 AndAlso Math.Round(item.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
        If createInvoice Then
          If item.VoucherNo <> lastVoucherNo Then
            entry = New UniMicro.VoucherEntry
            Select Case vouchers(0).VoucherOrigin
              Case VoucherOriginEnum.CashJournal
                entry.Description = "Kassejournal " & JournalNo
              Case VoucherOriginEnum.InvoiceJournal
                entry.Description = "Fakturajournal " & JournalNo
              Case VoucherOriginEnum.WebJournal
                entry.Description = "Webjournal " & JournalNo
            End Select
            lstEntries.Add(entry)
            lastVoucherNo = item.VoucherNo
          End If
        End If
        Dim draftLine As New UniMicro.DraftLine
        If item.AccountType = AccountTypeEnum.Customer Then
          ' GetCustomerId returns a negative value on error and 0 when the customer is not found.
          ' A missing customer is created from the voucher's customer record, but only if that
          ' record exists with a positive ID.
          Dim customerId As Long = uniClient.GetCustomerId(item.Account)
          If customerId < 0 Then
            Throw New WarningException("Kunne ikke hente kunde i Uni Economy: " & uniClient.LastErrorMessage)
          ElseIf customerId = 0 Then
            If item.Customer IsNot Nothing AndAlso item.Customer.ID > 0 Then
              Dim newCustomer As New UniMicro.Customer
              newCustomer.CustomerNumber = item.Customer.CustomerNo
              newCustomer.OrgNumber = item.Customer.CompanyNo
              newCustomer.Info = New UniMicro.BusinessRelation
              newCustomer.Info.Name = item.Customer.Name
              newCustomer.Info.InvoiceAddress = New UniMicro.Address
              newCustomer.Info.InvoiceAddress.AddressLine1 = item.Customer.MailingAddress
              newCustomer.Info.InvoiceAddress.PostalCode = item.Customer.MailingZip
              newCustomer.Info.InvoiceAddress.City = item.Customer.MailingCity
              customerId = uniClient.CreateCustomer(newCustomer).ID.Value
            Else
              Throw New WarningException(String.Format("Kundenummer {0} mangler i Uni Economy.", item.Account))
            End If
          End If
          ' Customer lines post to the account the service links to that customer rather than to
          ' item.Account.
          draftLine.AccountId = uniClient.GetAccountIdForCustomer(CInt(customerId))
        Else
          draftLine.AccountId = uniClient.GetAccountId(item.Account)
        End If
        ' Both account lookups return 0 for not found and a negative value for a failed search.
        If draftLine.AccountId = 0 Then
          Throw New WarningException("Mangler konto " & item.Account & ": " & uniClient.LastErrorMessage)
        ElseIf draftLine.AccountId < 0 Then
          Throw New WarningException("Feilmelding ved søk på konto i Uni Economy: " & uniClient.LastErrorMessage)
        End If
        ' The posted amount is the gross amount rounded to two decimals; the (B...) suffix in the
        ' description carries the voucher number.
        draftLine.Amount = Math.Round(item.BrtoAmount, 2, MidpointRounding.AwayFromZero)
        draftLine.Description = entry.Description & " (B" & item.VoucherNo & ")"
        draftLine.FinancialDate = item.VoucherDate.ToString("yyyy-MM-dd")
        ' Invoice number and due date are set only when a due date exists. Cash-paid invoices use
        ' the invoice number; all others use the voucher number.
        If item.DueDate IsNot Nothing Then
          If item.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
            draftLine.InvoiceNumber = CStr(item.InvoiceNo)
          Else
            draftLine.InvoiceNumber = CStr(item.VoucherNo)
          End If
          draftLine.DueDate = item.DueDate.Value.ToString("yyyy-MM-dd")
        End If
        If Not String.IsNullOrWhiteSpace(item.KidCode) Then
          draftLine.PaymentID = item.KidCode
        End If

        ' VAT code 0 sets a VAT type only on sales accounts, using the free VAT code or the
        ' default code "5". Other accounts with code 0 are sent without a VAT type.
        If item.VatCode = 0 Then
          If item.AccountType = AccountTypeEnum.Sales Then 'Free vat
            If String.IsNullOrEmpty(item.FreeVatCode) Then
              draftLine.VatTypeID = uniClient.GetVatId("5")
              If draftLine.VatTypeID = 0 Then
                Throw New WarningException("Fri mva kode ikke angitt. Benytter standard. Feil ved søk på mva kode i Uni Economy: " & uniClient.LastErrorMessage)
              ElseIf draftLine.VatTypeID < 0 Then
                Throw New WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & uniClient.LastErrorMessage)
              End If
            Else
              draftLine.VatTypeID = uniClient.GetVatId(item.FreeVatCode)
              If draftLine.VatTypeID = 0 Then
                Throw New WarningException($"Fant ikke fri mva kode {item.FreeVatCode} i Uni Economy" & vbCrLf & uniClient.LastErrorMessage)
              ElseIf draftLine.VatTypeID < 0 Then
                Throw New WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & uniClient.LastErrorMessage)
              End If
            End If
          End If
        Else
          ' Without an external code, the VAT type is picked from the local percentage. A rate of
          ' 14 falls in the first range and gives "33", 15 gives "31", and 25 or 0 falls through
          ' to "3".
          If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(item.VatCode).ExternalVatCode) Then
            Dim percent As Decimal = Cache(Of Vat).GetID(item.VatCode).Percentage
            If percent >= 6 AndAlso percent <= 14 Then
              draftLine.VatTypeID = uniClient.GetVatId("33")
            ElseIf percent >= 14 AndAlso percent <= 20 Then
              draftLine.VatTypeID = uniClient.GetVatId("31")
            Else
              draftLine.VatTypeID = uniClient.GetVatId("3")
            End If
            If draftLine.VatTypeID = 0 Then
              Throw New WarningException("Mva kode ikke angitt. Benytter standard. Feil ved søk på mva kode i Uni Economy: " & uniClient.LastErrorMessage)
            ElseIf draftLine.VatTypeID < 0 Then
              Throw New WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & uniClient.LastErrorMessage)
            End If
          Else
            ' An external VAT code set on the local record is passed straight to the lookup.
            draftLine.VatTypeID = uniClient.GetVatId(Cache(Of Vat).GetID(item.VatCode).ExternalVatCode)
            If draftLine.VatTypeID = 0 Then
              Throw New WarningException($"Fant ikke mva kode {item.FreeVatCode} i Uni Economy" & vbCrLf & uniClient.LastErrorMessage)
            ElseIf draftLine.VatTypeID < 0 Then
              Throw New WarningException("Feilmelding ved søk på mva kode i Uni Economy: " & uniClient.LastErrorMessage)
            End If

          End If
        End If
        ' Dimensions is created only when project, department or object is positive, so lines with
        ' none of them carry no dimensions object.
        If item.Project > 0 Then
          draftLine.Dimensions = New UniMicro.Dimensions
          draftLine.Dimensions.ProjectID = uniClient.GetProjectId(item.Project)
        End If
        If item.Department > 0 Then
          If draftLine.Dimensions Is Nothing Then
            draftLine.Dimensions = New UniMicro.Dimensions
          End If
          draftLine.Dimensions.DepartmentID = uniClient.GetDepartmentId(item.Department)
        End If
        If item.AcObject > 0 Then
          If draftLine.Dimensions Is Nothing Then
            draftLine.Dimensions = New UniMicro.Dimensions
          End If
          draftLine.Dimensions.Dimension5ID = uniClient.GetDimension5Id(item.AcObject)
        End If
        entry.DraftLines.Add(draftLine)
      End If
    Next

    ' All entries go in a single call, with the parsed parameters, including action, passed along.
    uniClient.PostVouchers(lstEntries, dict)
    Return Nothing

  End Function

  ''' <summary>
  ''' Works with the VismaEAccounting client in two passes: it checks every line first and posts
  ''' only afterwards. A missing customer, account or fiscal year therefore stops the batch before
  ''' any voucher is sent. On success it writes a one-line confirmation to FileName and returns that
  ''' path.
  ''' </summary>
  Private Shared Function SendToVismaEAccounting(FileName As String, vouchers As List(Of Voucher), RefreshToken As String, JournalNo As Integer) As String

    Dim appSetup As New Setup
    ' The posting loop opens a new voucher at every change of VoucherNo, so lines belonging to one
    ' voucher must be adjacent after this sort.
    vouchers.Sort
    Dim eAccounting As New VismaEAccounting
    ' As with the other client, Nothing means failure, an empty string means nothing to store, and
    ' any other value is saved.
    Dim tokenOrError As String = eAccounting.Connect(RefreshToken)
    If tokenOrError Is Nothing Then
      Throw New WarningException("Kunne ikke koble til Visma EAccounting (" & eAccounting.LastError & ")")
    ElseIf tokenOrError = String.Empty Then
      'Do nothing
    Else
      Setup.UpdateAccountingJournalUsername(tokenOrError)
    End If

    ' VAT codes and accounts are reloaded into the client before any line is checked against them.
    If Not eAccounting.RefreshVatCodes() Then
      Throw New WarningException("Henting av mva koder feilet (" & eAccounting.LastError & ")")
    End If
    If Not eAccounting.RefreshAccounts() Then
      Throw New WarningException("Henting av kontoer feilet (" & eAccounting.LastError & ")")
    End If
    For Each item In vouchers
      If item.VatCode >= 0 AndAlso Math.Round(item.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

        ' Each line with a customer record updates that customer first, so GetCustomerId below can
        ' find customers that existed only locally.
        If item.Customer IsNot Nothing AndAlso item.Customer.ID > 0 Then
          If Not eAccounting.UpdateCustomer(item.Customer) Then
            Throw New WarningException("Kunne ikke oppdatere kunde (" & eAccounting.LastError & ")")
          End If
        End If

        If item.AccountType = AccountTypeEnum.Customer Then
          If String.IsNullOrWhiteSpace(eAccounting.GetCustomerId(item.Account)) Then
            Throw New WarningException("Mangler kunde " & item.Account & " i Visma eAccounting, og den mangler også i Galderel slik at vi ikke får opprettet den heller.")
          End If
        Else
          If Not eAccounting.AccountExists(item.Account) Then
            Throw New WarningException("Mangler konto " & item.Account & " i Visma eAccounting")
          End If
        End If
        If Not eAccounting.FiscalYearExists(item.VoucherDate) Then
          Throw New WarningException(String.Format("Regnskapsår for dato {0} eksisterer ikke i Visma eAccounting", item.VoucherDate))
        End If
        ' These lookups run during the checking pass and their results are discarded; the posting
        ' pass repeats them and uses the IDs.
        If item.Project > 0 Then
          eAccounting.GetProjectId(item.Project)
        End If
        If item.Department > 0 Then
          eAccounting.GetCostCenterItem(1, item.Department)
        End If
        If item.AcObject > 0 Then
          eAccounting.GetCostCenterItem(2, item.AcObject)
        End If
      End If
    Next

    ' Starting at -1 makes the first kept line open a voucher, unless its own number is -1.
    Dim lastVoucherNo As Integer = -1
    Dim veVoucher As VismaEAccounting.VoucherApi = Nothing
    Dim veVoucherRow As VismaEAccounting.VoucherRowApi
    Dim veVoucherRows As New List(Of VismaEAccounting.VoucherRowApi)
    Dim legerItem As VismaEAccounting.CustomerLedgerItemApi
    Dim legerItems As New List(Of VismaEAccounting.CustomerLedgerItemApi)
    For Each item In vouchers
      If item.VatCode >= 0 AndAlso Math.Round(item.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
        ' A changed voucher number flushes the voucher built so far. Its rows are attached and it
        ' is posted; then each pending ledger item gets the posted voucher's Id and is posted too.
        If item.VoucherNo <> lastVoucherNo Then
          If veVoucher IsNot Nothing Then
            veVoucher.Rows = veVoucherRows.ToArray
            If Not eAccounting.PostVoucher(veVoucher) Then
              Throw New WarningException(eAccounting.LastError)
            Else
              If legerItems.Count > 0 Then
                For Each leg In legerItems
                  leg.VoucherId = veVoucher.Id
                  If Not eAccounting.PostCustomerLedgerItem(leg) Then
                    Throw New WarningException(eAccounting.LastError)
                  End If
                Next
              End If
            End If
          End If
          veVoucher = New VismaEAccounting.VoucherApi
          veVoucher.VoucherDate = item.VoucherDate.ToString("yyyy-MM-dd")
          Select Case item.VoucherOrigin
            Case VoucherOriginEnum.CashJournal
              veVoucher.VoucherText = "Kassejournal " & JournalNo & " (B" & item.VoucherNo & ")"
            Case VoucherOriginEnum.InvoiceJournal
              veVoucher.VoucherText = "Fakturajournal " & JournalNo & " (B" & item.VoucherNo & ")"
            Case VoucherOriginEnum.WebJournal
              veVoucher.VoucherText = "Webjournal " & JournalNo & " (B" & item.VoucherNo & ")"
          End Select
          veVoucherRows = New List(Of VismaEAccounting.VoucherRowApi)
          legerItems = New List(Of VismaEAccounting.CustomerLedgerItemApi)
          lastVoucherNo = item.VoucherNo
        End If

        ' Customer lines post to account 1500 and also produce a customer ledger item, which is
        ' tied to the voucher once that voucher is posted.
        If item.AccountType = AccountTypeEnum.Customer Then
          veVoucherRow = New VismaEAccounting.VoucherRowApi
          veVoucherRow.AccountNumber = 1500
          veVoucherRow.TransactionText = Left(item.Description, 50)
          ' The sign of BrtoAmount picks the credit or debit column, while the value written is
          ' AccountingBrtoAmount rounded to two decimals.
          If item.BrtoAmount < 0 Then
            veVoucherRow.CreditAmount = Math.Round(item.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
          Else
            veVoucherRow.DebitAmount = Math.Round(item.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
          End If
          veVoucherRow.VatCodeId = eAccounting.GetVatCode(item.VatCode, item.FreeVatCode)
          If item.Project > 0 Then
            veVoucherRow.ProjectId = eAccounting.GetProjectId(item.Project)
          End If
          If item.Department > 0 Then
            veVoucherRow.CostCenterItemId1 = eAccounting.GetCostCenterItem(1, item.Department)
          End If
          If item.AcObject > 0 Then
            veVoucherRow.CostCenterItemId2 = eAccounting.GetCostCenterItem(2, item.AcObject)
          End If
          veVoucherRows.Add(veVoucherRow)
          legerItem = New VismaEAccounting.CustomerLedgerItemApi
          legerItem.CurrencyCode = "NOK"
          legerItem.CurrencyRate = Nothing
          legerItem.CurrencyRateUnit = Nothing
          legerItem.CustomerId = eAccounting.GetCustomerId(item.Account)
          ' A missing due date defaults to today. The item counts as a credit invoice when Amount
          ' is negative, and its totals use the rounded gross amount.
          legerItem.DueDate = If(item.DueDate, Today).ToString("yyyy-MM-dd")
          legerItem.InvoiceDate = item.VoucherDate.ToString("yyyy-MM-dd")
          legerItem.InvoiceNumber = item.VoucherNo
          legerItem.IsCreditInvoice = item.Amount < 0
          legerItem.RemainingAmountInvoiceCurrency = Math.Round(item.BrtoAmount, 2, MidpointRounding.AwayFromZero)
          legerItem.RoundingsAmountInvoiceCurrency = 0
          legerItem.TotalAmountInvoiceCurrency = Math.Round(item.BrtoAmount, 2, MidpointRounding.AwayFromZero)
          legerItem.VATAmountInvoiceCurrency = item.VatAmount
          legerItems.Add(legerItem)
        Else
          veVoucherRow = New VismaEAccounting.VoucherRowApi
          veVoucherRow.AccountNumber = item.Account
          veVoucherRow.TransactionText = Left(item.Description, 50)
          If item.BrtoAmount < 0 Then
            veVoucherRow.CreditAmount = Math.Round(item.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
          Else
            veVoucherRow.DebitAmount = Math.Round(item.AccountingBrtoAmount, 2, MidpointRounding.AwayFromZero)
          End If
          veVoucherRow.VatCodeId = eAccounting.GetVatCode(item.VatCode, item.FreeVatCode)
          If item.Project > 0 Then
            veVoucherRow.ProjectId = eAccounting.GetProjectId(item.Project)
          End If
          If item.Department > 0 Then
            veVoucherRow.CostCenterItemId1 = eAccounting.GetCostCenterItem(1, item.Department)
          End If
          If item.AcObject > 0 Then
            veVoucherRow.CostCenterItemId2 = eAccounting.GetCostCenterItem(2, item.AcObject)
          End If
          veVoucherRows.Add(veVoucherRow)
        End If
      End If
    Next
    ' The last voucher is never followed by a change of number, so it is flushed here in the same
    ' way.
    If veVoucher IsNot Nothing Then
      veVoucher.Rows = veVoucherRows.ToArray
      If Not eAccounting.PostVoucher(veVoucher) Then
        Throw New WarningException(eAccounting.LastError)
      Else
        If legerItems.Count > 0 Then
          For Each leg In legerItems
            leg.VoucherId = veVoucher.Id
            If Not eAccounting.PostCustomerLedgerItem(leg) Then
              Throw New WarningException(eAccounting.LastError)
            End If
          Next
        End If
      End If
    End If

    ' The file only records that the batch was sent; it is written in code page 1252.
    Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    sw.WriteLine("Bunt fra GaldeRel er sendt til eAccounting")
    sw.Close()
    Return FileName
  End Function

  ''' <summary>
  ''' Writes two fixed-width files, KUNDOPPR.DAT for customers and REGNPOS.DAT for postings, into
  ''' the folder of FileName. It returns both paths, but lists the customer file only when a
  ''' customer was written. Text fields are padded and then cut, so a value longer than its field is
  ''' truncated.
  ''' </summary>
  Private Shared Function VismaContractingToDisk(FileName As String, Vouchers As List(Of Voucher)) As List(Of String)

    Dim appSetup As New Setup
    Dim fileNameCustomer As String = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), "KUNDOPPR.DAT")
    Dim fileNameVoucher As String = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), "REGNPOS.DAT")
    Dim sw As New System.IO.StreamWriter(fileNameVoucher, False, System.Text.Encoding.GetEncoding(1252))
    Dim sw2 As New System.IO.StreamWriter(fileNameCustomer, False, System.Text.Encoding.GetEncoding(1252))
    ' entries holds the customer numbers already written, so each customer gets one record however
    ' many lines refer to it.
    Dim entries As New List(Of Integer)
    For Each item In Vouchers
      If item.VatCode >= 0 AndAlso Math.Round(item.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
        If item.Customer IsNot Nothing Then
          If Not entries.Contains(item.Customer.CustomerNo) Then
            entries.Add(item.Customer.CustomerNo)
            ' Writes a 178-character customer record. Every string field read here must be
            ' non-null, because PadRight is called on it. Numbers are right-aligned and then cut,
            ' so customer 123456 becomes "12345".
            sw2.Write(item.Customer.CustomerNo.ToString.PadLeft(5).Substring(0, 5))
            sw2.Write(item.Customer.Name.PadRight(40).Substring(0, 40))
            sw2.Write(item.Customer.MailingAddress.PadRight(40).Substring(0, 40))
            sw2.Write(item.Customer.MailingZip.PadRight(7).Substring(0, 7))
            sw2.Write(item.Customer.MailingCity.PadRight(25).Substring(0, 25))
            sw2.Write(item.Customer.Contact.PadRight(20).Substring(0, 20))
            sw2.Write(item.Customer.Telephone.PadRight(10).Substring(0, 10))
            sw2.Write(item.Customer.Phone.PadRight(10).Substring(0, 10))
            sw2.Write(Space(10))
            sw2.Write(item.Customer.Name.PadRight(6).Substring(0, 6))
            sw2.Write("00")
            sw2.WriteLine("000")
          End If
        End If
        ' The first character gives the record kind. A customer line with a negative amount gets
        ' "1" and a blank reference, other customer lines get "0" and the voucher number, and
        ' non-customer lines get "3" and the invoice number or blanks.
        If item.AccountType = AccountTypeEnum.Customer Then
          If item.Amount < 0 Then
            sw.Write("1")
            sw.Write(Space(7))
          Else
            sw.Write("0")
            sw.Write(item.VoucherNo.ToString.PadLeft(7).Substring(0, 7))
          End If
        Else
          sw.Write("3")
          If item.InvoiceNo > 0 Then
            sw.Write(item.InvoiceNo.ToString.PadLeft(7).Substring(0, 7))
          Else
            sw.Write(Space(7))
          End If
        End If
        ' Each posting line is 89 characters: reference fields, the voucher date in three forms,
        ' the due date or blanks, account, department, two flags, the amount and a 30-character
        ' description.
        sw.Write(item.VoucherNo.ToString.PadLeft(7).Substring(0, 7))
        sw.Write(item.VoucherDate.ToString("ddMMyyyy"))
        sw.Write(item.VoucherDate.ToString("yyyy"))
        sw.Write(item.VoucherDate.ToString("MM"))
        If item.DueDate IsNot Nothing Then
          sw.Write(item.DueDate.Value.ToString("ddMMyyyy"))
        Else
          sw.Write(Space(8))
        End If
        sw.Write(item.Account.ToString.PadLeft(5).Substring(0, 5))
        sw.Write(item.Department.ToString.PadLeft(3).Substring(0, 3))
        sw.Write("1")
        ' This flag is 0 for customer lines and 1 for all others.
        If item.AccountType = AccountTypeEnum.Customer Then
          sw.Write("0")
        Else
          sw.Write("1")
        End If
        ' The amount is written in hundredths with a trailing sign, right-aligned in 12
        ' characters: 123.45 becomes "12345+" and -50.5 becomes "5050-".
        sw.Write((item.BrtoAmount * 100).ToString("0+;0-").PadLeft(12).Substring(0, 12))
        sw.WriteLine(item.Description.PadRight(30).Substring(0, 30))
      End If
    Next
    sw.Close()
    sw2.Close()

    Dim lst As New List(Of String)
    If entries.Count > 0 Then
      lst.Add(fileNameCustomer)
    End If
    lst.Add(fileNameVoucher)
    Return lst

  End Function

#End Region

End Class
