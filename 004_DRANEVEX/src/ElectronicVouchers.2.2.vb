' Posts a list of vouchers to one of two external accounting targets. SendToWS_Voucher reads
' voucher types from Setup and a pipe-separated settings string packed into the url. It groups
' consecutive lines that share a VoucherNo into VUXML vouchers with their dimensions and invoice
' data, then posts them through WS_Voucher and throws a WarningException on failure.
' SendToBusinessNXT connects a BusinessNXT client, creates missing customers, maps each line to
' one BusinessNXT.Voucher and sends them all as one batch. Any error text from that batch is
' written to a file whose path is returned. Both methods skip lines with a negative VatCode or an
' amount that rounds to zero.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports PELLANOR

Partial Public Class ElectronicVouchers

#Region "Web Voucher"

  ''' <summary>
  ''' Returns Nothing both on success and on an empty list; failure is reported only by throwing.
  ''' The url argument carries up to four pipe-separated parts: the endpoint, five comma-separated
  ''' dimension placeholders, accounts that get no dimensions, and comma-separated name=value
  ''' options.
  ''' </summary>
  Private Shared Function SendToWS_Voucher(vouchers As List(Of Voucher), journalNo As Integer, url As String, userName As String, password As String) As String
    If vouchers.Count = 0 Then Return Nothing

    Dim setup As New Setup
    Dim generalVouhcherType As Integer, invoiceVoucherType As Integer, creditNoteVoucherType As Integer
    Dim departmentPlaceHolders(4) As Integer
    Dim noDepartmentAccounts As New HashSet(Of Integer), noDepartmentAccounts2 As New HashSet(Of Integer)

    Integer.TryParse(setup.VoucherTypeGeneral, generalVouhcherType)
    Integer.TryParse(setup.VoucherTypeInvoice, invoiceVoucherType)
    Integer.TryParse(setup.VoucherTypeCreditNote, creditNoteVoucherType)

    ' TryParse leaves 0 for blank or non-numeric setup text, so those cases and an explicit 0 all
    ' fall back to 6, 2 and 4.
    If generalVouhcherType = 0 Then generalVouhcherType = 6
    If invoiceVoucherType = 0 Then invoiceVoucherType = 2
    If creditNoteVoucherType = 0 Then creditNoteVoucherType = 4

    ' Example: endpoint|10,20,0,0,5|3000,4|company=2,approveVoucher keeps endpoint as the url. It
    ' sets placeholders 10 and 20 for dimension2 and dimension3 and 5 for dimension6, excludes
    ' accounts as described below, sets company to 2 and sets approveVoucher to True.
    Dim split As String() = url.Split("|")
    url = split(0)

    If split.Length > 1 Then
      Dim dpSplit As String() = split(1).Split(",")
      ' Missing or non-numeric entries leave a placeholder at 0, meaning none for that slot;
      ' indexes 0 to 4 feed dimension2, dimension3, dimension4, dimension5 and dimension6 below.
      For idx = 0 To 4
        Dim dp As Integer
        If dpSplit.Length > idx AndAlso Integer.TryParse(dpSplit(idx), dp) Then
          departmentPlaceHolders(idx) = dp
        End If
      Next
    End If
    If split.Length > 2 Then
      Dim naSplit As String() = split(2).Split(",")
      For Each noDepartmentAccount As String In naSplit
        Dim account As Integer
        If Integer.TryParse(noDepartmentAccount, account) Then
          ' Values below 10 are kept apart and later compared with Tools.GetNoOfDigits of the
          ' account, while larger values must equal the account itself. With 3000,4, account 3000
          ' is excluded, and so is any account whose GetNoOfDigits value is 4.
          If account < 10 Then
            noDepartmentAccounts2.Add(account)
          Else
            noDepartmentAccounts.Add(account)
          End If
        End If
      Next
    End If

    Dim ws As New WS_Voucher(url, userName, password)

    Dim vuxml As New VUXML

    ' Set company and division
    Dim company = "1"
    ' Company defaults to "1" and division to "0" on every voucher unless the options override
    ' them; company is an inferred String, so an integer option is stored as its text.
    Dim division As String = "0"

    ' Vouchers information
    vuxml.vouchers = New VUXMLVouchers()
    ' A flag given without =value becomes True, and a flag with a value only changes when
    ' Boolean.TryParse succeeds. Each Specified field is set alongside so the flag is emitted.
    ' Blank entries and unknown names are ignored.
    If split.Length > 3 Then
      Dim voucherParams As String() = split(3).Split(",")
      For Each voucherParam As String In voucherParams
        If String.IsNullOrWhiteSpace(voucherParam) Then
          Continue For
        End If

        ' Split cuts at every =, so only the text between the first and second = is used as the
        ' value.
        Dim splitParam As String() = voucherParam.Split("=")
        Select Case splitParam(0)
          Case "allowDifference"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.allowDifference = bValue
                vuxml.vouchers.allowDifferenceSpecified = True
              End If
            Else
              vuxml.vouchers.allowDifference = True
              vuxml.vouchers.allowDifferenceSpecified = True
            End If
          Case "allowIllegalAccount"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.allowIllegalAccount = bValue
                vuxml.vouchers.allowIllegalAccountSpecified = True
              End If
            Else
              vuxml.vouchers.allowIllegalAccount = True
              vuxml.vouchers.allowIllegalAccountSpecified = True
            End If
          Case "checkCsNo"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.checkCsNo = bValue
                vuxml.vouchers.checkCsNoSpecified = True
              End If
            Else
              vuxml.vouchers.checkCsNo = True
              vuxml.vouchers.checkCsNoSpecified = True
            End If
          Case "checkVoucherNo"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.checkVoucherNo = bValue
                vuxml.vouchers.checkVoucherNoSpecified = True
              End If
            Else
              vuxml.vouchers.checkVoucherNo = True
              vuxml.vouchers.checkVoucherNoSpecified = True
            End If
          Case "checkExternalId"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.checkExternalId = bValue
                vuxml.vouchers.checkExternalIdSpecified = True
              End If
            Else
              vuxml.vouchers.checkExternalId = True
              vuxml.vouchers.checkExternalIdSpecified = True
            End If
          Case "errorAccount"
            If splitParam.Length > 1 Then
              vuxml.vouchers.errorAccount = splitParam(1)
            End If
          Case "errorVoucherType"
            Dim iValue As Integer
            If splitParam.Length > 1 AndAlso Integer.TryParse(splitParam(1), iValue) Then
              vuxml.vouchers.errorVoucherType = iValue
              vuxml.vouchers.accumulateEqualVouchersSpecified = True
            End If
          Case "accumulateEqualVouchers"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.accumulateEqualVouchers = bValue
                vuxml.vouchers.accumulateEqualVouchersSpecified = True
              End If
            Else
              vuxml.vouchers.accumulateEqualVouchers = True
              vuxml.vouchers.accumulateEqualVouchersSpecified = True
            End If
          Case "approveVoucher", "approveVoucer"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.approveVoucher = bValue
                vuxml.vouchers.approveVoucherSpecified = True
              End If
            Else
              vuxml.vouchers.approveVoucher = True
              vuxml.vouchers.approveVoucherSpecified = True
            End If
          Case "updateVoucher"
            Dim bValue As Boolean
            If splitParam.Length > 1 Then
              If Boolean.TryParse(splitParam(1), bValue) Then
                vuxml.vouchers.updateVoucher = bValue
                vuxml.vouchers.updateVoucherSpecified = True
              End If
            Else
              vuxml.vouchers.updateVoucher = True
              vuxml.vouchers.updateVoucherSpecified = True
            End If
          Case "company", "Company"
            Dim iValue As Integer
            ' Negative or non-numeric company and division values are ignored, keeping the
            ' defaults.
            If splitParam.Length > 1 AndAlso Integer.TryParse(splitParam(1), iValue) AndAlso iValue >= 0 Then
              company = iValue
            End If
          Case "division", "Division"
            Dim iValue As Integer
            If splitParam.Length > 1 AndAlso Integer.TryParse(splitParam(1), iValue) AndAlso iValue >= 0 Then
              division = iValue
            End If
        End Select
      Next
    End If
    Dim vuxmlVouchers As New List(Of VUXMLVouchersVoucher)
    ' The first header comes from vouchers(0) even if that line is later skipped, so a list whose
    ' lines are all skipped still posts one voucher with no transactions.
    Dim currentVoucher As New VUXMLVouchersVoucher With {.accountant = userName, .responsible = userName, .company = company, .division = division}
    currentVoucher.externalId = vouchers(0).VoucherNo
    currentVoucher.voucherDate = vouchers(0).VoucherDate
    currentVoucher.period = vouchers(0).VoucherDate.Month
    ' Only customer lines from an invoice journal get the invoice or credit note type, picked by
    ' the sign of Amount; every other line uses the general type.
    If vouchers(0).AccountType = AccountTypeEnum.Customer AndAlso vouchers(0).VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
      If vouchers(0).Amount < 0 Then
        currentVoucher.voucherType = creditNoteVoucherType
      Else
        currentVoucher.voucherType = invoiceVoucherType
      End If
    Else
      currentVoucher.voucherType = generalVouhcherType
    End If

    Dim trans As New List(Of VUXMLVouchersVoucherTransaction)
    Dim lastVoucherNo = vouchers(0).VoucherNo

    ' Lines are grouped by change of VoucherNo, so input must be ordered by voucher number. A
    ' number that reappears after a different one starts a separate voucher.
    For Each voucher In vouchers
      ' Amounts are rounded to two decimals away from zero first, so 0.004 counts as zero and is
      ' skipped, while 0.005 rounds to 0.01 and is kept.
      If voucher.VatCode < 0 OrElse Math.Round(voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For

      ' Closes the pending voucher with the transactions gathered so far, then starts a new header
      ' from this line.
      If voucher.VoucherNo <> lastVoucherNo Then
        currentVoucher.transaction = trans.ToArray
        vuxmlVouchers.Add(currentVoucher)

        currentVoucher = New VUXMLVouchersVoucher With {.accountant = userName, .responsible = userName, .company = company, .division = division}
        currentVoucher.externalId = voucher.VoucherNo
        currentVoucher.voucherDate = voucher.VoucherDate
        currentVoucher.period = voucher.VoucherDate.Month
        If voucher.AccountType = AccountTypeEnum.Customer AndAlso voucher.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
          If voucher.Amount < 0 Then
            currentVoucher.voucherType = creditNoteVoucherType
          Else
            currentVoucher.voucherType = invoiceVoucherType
          End If
        Else
          currentVoucher.voucherType = generalVouhcherType
        End If

        trans = New List(Of VUXMLVouchersVoucherTransaction)
        lastVoucherNo = voucher.VoucherNo
      End If


      Dim trn As New VUXMLVouchersVoucherTransaction

      Dim customerId As Integer? = voucher.Customer?.ID

      ' ItemsElementName and Items are parallel arrays. Each entry in customerIDs names the
      ' element whose value sits at the same index in accountVals, and the account is always
      ' first.
      Dim customerIDs As New List(Of ItemsChoiceType)
      Dim accountVals As New List(Of String)
      customerIDs.Add(ItemsChoiceType.account)
      accountVals.Add(voucher.Account)
      ' AndAlso binds tighter than OrElse. Dimensions are added when both exclusion sets are
      ' empty, or when the account is not in the first set and its GetNoOfDigits value is not in
      ' the second.
      If (noDepartmentAccounts.Count = 0 AndAlso noDepartmentAccounts2.Count = 0) OrElse Not noDepartmentAccounts.Contains(voucher.Account) AndAlso Not noDepartmentAccounts2.Contains(Tools.GetNoOfDigits(voucher.Account)) Then
        ' A positive value on the line wins over the placeholder. For example, Department 0 with
        ' placeholder 10 sends dimension2 = 10, and when neither is positive no dimension2 is
        ' sent.
        If voucher.Department > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension2)
          accountVals.Add(voucher.Department)
        ElseIf departmentPlaceHolders(0) > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension2)
          accountVals.Add(CStr(departmentPlaceHolders(0)))
        End If
        If voucher.Project > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension3)
          accountVals.Add(voucher.Project)
        ElseIf departmentPlaceHolders(1) > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension3)
          accountVals.Add(CStr(departmentPlaceHolders(1)))
        End If
        ' Dimensions 4 and 5 come only from placeholders, never from the line.
        If departmentPlaceHolders(2) > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension4)
          accountVals.Add(CStr(departmentPlaceHolders(2)))
        End If
        If departmentPlaceHolders(3) > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension5)
          accountVals.Add(CStr(departmentPlaceHolders(3)))
        End If
        If voucher.AcObject > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension6)
          accountVals.Add(voucher.AcObject)
        ElseIf departmentPlaceHolders(4) > 0 Then
          customerIDs.Add(ItemsChoiceType.dimension6)
          accountVals.Add(CStr(departmentPlaceHolders(4)))
        End If
      End If
      trn.ItemsElementName = customerIDs.ToArray
      trn.Items = accountVals.ToArray

      If String.IsNullOrWhiteSpace(voucher.Currency) Then
      End If

      trn.voucherText = voucher.Description

      trn.baseAmount = voucher.BrtoAmount

      ' VatCode 0 passes FreeVatCode through as text, and positive codes send ExternalVatCode from
      ' the Vat cache. Negative codes never reach here because of the skip above.
      If voucher.VatCode = 0 Then
        trn.taxCode = voucher.FreeVatCode
      ElseIf voucher.VatCode > 0 Then
        trn.taxCode = Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode
      End If


      ' The invoice block is created by whichever of invoice number, KID or due date is present
      ' first; with none of them, no invoice element is sent.
      If voucher.InvoiceNo > 0 Then
        If trn.invoice Is Nothing Then trn.invoice = New VUXMLVouchersVoucherTransactionInvoice
        trn.invoice.invoiceNo = voucher.InvoiceNo
      End If
      If Not String.IsNullOrWhiteSpace(voucher.KidCode) Then
        If trn.invoice Is Nothing Then trn.invoice = New VUXMLVouchersVoucherTransactionInvoice
        trn.invoice.KID = voucher.KidCode
      End If
      If voucher.DueDate.HasValue Then
        If trn.invoice Is Nothing Then trn.invoice = New VUXMLVouchersVoucherTransactionInvoice
        trn.invoice.dueDate = voucher.DueDate.Value
        trn.invoice.invoiceDate = voucher.VoucherDate
      End If
      ' When only the KID or due date created the block, the voucher number stands in as invoice
      ' number. csID is the customer number, or the account when no customer is attached.
      If trn.invoice IsNot Nothing Then
        If String.IsNullOrWhiteSpace(trn.invoice.invoiceNo) Then
          trn.invoice.invoiceNo = voucher.VoucherNo
        End If
        If voucher.Customer IsNot Nothing Then
          trn.invoice.csID = voucher.Customer.CustomerNo
        Else
          trn.invoice.csID = voucher.Account
        End If
      End If

      trans.Add(trn)
    Next
    ' Flushes the last open voucher, which the loop itself never closes.
    currentVoucher.transaction = trans.ToArray
    vuxmlVouchers.Add(currentVoucher)

    ' Lets add all vouchers to the VUXML object
    vuxml.vouchers.voucher = vuxmlVouchers.ToArray

    ' This call sends the vouchers that have been set (created) on the WS_Voucher object
    If Not ws.PostVouchers(vuxml) Then

      ' The thrown message carries LastErrorMessage, or a generic text when it is blank.
      If String.IsNullOrWhiteSpace(ws.LastErrorMessage) Then
        Throw New WarningException("Kunne ikke sende bilag av ukjent årsak")
      End If

      Throw New WarningException("Kunne ikke sende bilag: " & ws.LastErrorMessage)
    End If
    Return Nothing
  End Function

#End Region

#Region "BusinessNXT"

  ''' <summary>
  ''' Sends each kept line as its own BusinessNXT voucher, all in one batch. Returns the path of an
  ''' error file when the batch reports error text, otherwise Nothing; filename is only used to
  ''' derive that path.
  ''' </summary>
  Private Shared Function SendToBusinessNXT(filename As String, vouchers As List(Of Voucher), journalNo As Integer, companyId As Long) As String
    Dim bnxt As New BusinessNXT(companyId)
    ' Connect must run before the loop, because CustomerExists and CreateCustomer are called per
    ' line.
    bnxt.Connect()
    Dim setup As New Setup

    Dim bnxtVouchers As New List(Of BusinessNXT.Voucher)
    For Each v In vouchers
      If v.VatCode < 0 OrElse Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For

      If v.Customer IsNot Nothing Then
        ' The lookup is by Account, but the associate is built from the attached customer's
        ' fields; a customer appearing on several lines is checked each time.
        If bnxt.CustomerExists(v.Account) = False Then
          Dim associate As New BusinessNXT.Associate
          associate.customerNo = v.Customer.CustomerNo
          associate.name = v.Customer.Name
          associate.addressLine1 = v.Customer.MailingAddress
          associate.addressLine2 = v.Customer.MailingAddress2
          associate.postCode = v.Customer.MailingZip
          associate.postalArea = v.Customer.MailingCity
          associate.companyNo = v.Customer.CompanyNo
          associate.emailAddress = v.Customer.Email
          associate.phone = v.Customer.Telephone
          associate.mobilePhone = v.Customer.Phone

          bnxt.CreateCustomer(associate)
        End If
      End If

      Dim bnxtVoucher As New BusinessNXT.Voucher
      bnxtVoucher.voucherNo = v.VoucherNo
      ' Customer lines other than SelviFenLine get the credit note or invoice type by the sign of
      ' Amount, and all others get the general type. An empty setup value falls back to 12, 11 or
      ' 6; any other text goes through CInt and must be numeric.
      If v.AccountType = AccountTypeEnum.Customer AndAlso v.VoucherType <> VoucherTypeEnum.SelviFenLine Then
        If v.Amount < 0 Then
          If setup.VoucherTypeCreditNote = String.Empty Then
            bnxtVoucher.voucherType = 12
          Else
            bnxtVoucher.voucherType = CInt(setup.VoucherTypeCreditNote)
          End If
        Else
          If setup.VoucherTypeInvoice = String.Empty Then
            bnxtVoucher.voucherType = 11
          Else
            bnxtVoucher.voucherType = CInt(setup.VoucherTypeInvoice)
          End If
        End If
      Else
        If setup.VoucherTypeGeneral = String.Empty Then
          bnxtVoucher.voucherType = 6
        Else
          bnxtVoucher.voucherType = CInt(setup.VoucherTypeGeneral)
        End If
      End If
      bnxtVoucher.text = v.Description

      Dim taxCode As Integer
      ' With VatCode 0, lines whose AccountType equals 0 use FreeVatCode, or 4 when it is empty;
      ' all other account types send 0.
      If v.VatCode = 0 Then
        If v.AccountType = 0 Then

          If String.IsNullOrEmpty(v.FreeVatCode) Then
            'FVK (Salg: innenfor avgiftsomradet, fritatt for avgift, uten referansenummer)
            taxCode = 4
          Else
            taxCode = CInt(v.FreeVatCode)
          End If
        Else
          taxCode = 0
        End If
      Else
        ' Without an ExternalVatCode, the rate's percentage picks the code: 6 to 12 gives 15, 13
        ' to 18 gives 13, and anything else gives 3. The ranges are inclusive with gaps, so 12.5
        ' falls to 3.
        If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(v.VatCode).ExternalVatCode) Then
          Select Case Cache(Of Vat).GetID(v.VatCode).Percentage
            Case 6D To 12D
              taxCode = 15
            Case 13D To 18D
              taxCode = 13
            Case Else
              taxCode = 3
          End Select
        Else
          taxCode = CInt(Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
        End If
      End If

      ' Each voucher posts one side only. A positive Debit account goes on the debit side,
      ' otherwise Credit is used, and the tax code follows the chosen side.
      If v.Debit > 0 Then
        bnxtVoucher.debitAccountNo = v.Debit
        bnxtVoucher.debitTaxCode = taxCode
      Else
        bnxtVoucher.creditAccountNo = v.Credit
        bnxtVoucher.creditTaxCode = taxCode
      End If

      bnxtVoucher.amountDomestic = v.AccountingBrtoAmount

      ' Dates are sent as yyyymmdd integers computed as year*10000 + month*100 + day, so month 7
      ' and day 9 add 709 to the year part.
      bnxtVoucher.voucherDate = v.VoucherDate.Year * 10000 + v.VoucherDate.Month * 100 + v.VoucherDate.Day
      bnxtVoucher.valueDate = bnxtVoucher.voucherDate
      ' Cash-paid customer lines point at the invoice being paid through crossReference. Other
      ' customer lines, except SelviFenLine, carry their own voucher number as invoice number plus
      ' the due date.
      If v.AccountType = AccountTypeEnum.Customer Then
        If v.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
          If v.InvoiceNo > 0 Then bnxtVoucher.crossReference = CStr(v.InvoiceNo)
        ElseIf v.VoucherType <> VoucherTypeEnum.SelviFenLine Then
          bnxtVoucher.invoiceNo = CStr(v.VoucherNo)
          If v.DueDate.HasValue Then bnxtVoucher.dueDate = (v.DueDate.Value.Year * 10000 + v.DueDate.Value.Month * 100 + v.DueDate.Value.Day)
        End If
      End If
      If Not String.IsNullOrWhiteSpace(v.KidCode) Then bnxtVoucher.cid = v.KidCode
      bnxtVoucher.orgUnit1 = v.Department
      bnxtVoucher.orgUnit2 = v.Project
      bnxtVoucher.orgUnit6 = v.AcObject

      bnxtVouchers.Add(bnxtVoucher)
    Next

    ' The batch name follows only the first voucher's origin. Any origin other than the three
    ' listed creates no batch, and the method returns Nothing.
    If bnxtVouchers.Count > 0 Then
      Dim s As String = Nothing
      Select Case vouchers(0).VoucherOrigin
        Case VoucherOriginEnum.CashJournal
          s = bnxt.CreateBatch("Galderel kassejournal " & journalNo, bnxtVouchers, setup)
        Case VoucherOriginEnum.InvoiceJournal
          s = bnxt.CreateBatch("Galderel fakturajournal " & journalNo, bnxtVouchers, setup)
        Case VoucherOriginEnum.WebJournal
          s = bnxt.CreateBatch("Galderel webjournal " & journalNo, bnxtVouchers, setup)
      End Select
      If Not String.IsNullOrWhiteSpace(s) Then
        ' Path.ChangeExtension adds a dot before the new extension, so journal.csv becomes
        ' journal._Feilmeldinger.txt. An existing file is overwritten and written in Windows code
        ' page 1252.
        filename = Path.ChangeExtension(filename, "_Feilmeldinger.txt")
        Using sw As New StreamWriter(filename, False, Encoding.GetEncoding(1252))
          sw.Write(s)
        End Using
        Return filename
      End If
    End If
    Return Nothing

  End Function

#End Region

End Class
