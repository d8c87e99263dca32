' Writes accounting vouchers to import files for three bookkeeping layouts (Matrix, Sage 50,
' Xledger) and a comma layout produced by AgroToDisk. Each writer walks the voucher list in the
' given order and keeps only lines with a non-negative VAT code whose amount, rounded to two
' decimals, is not zero. Each writer emits one row per kept line, and each returns the written
' path, or a list of paths for Sage 50. Amounts use a culture-independent number format with two
' decimals, a point and no grouping. AgroToDisk changes the caller's vouchers and list in place
' before writing, so the same list should not be reused for another export afterwards.
Imports PELLANOR


Partial Public Class ElectronicVouchers

  ''' <summary>
  ''' Writes a semicolon file: first one "1000" row per distinct customer, then each voucher as a
  ''' "100" header, its "110" lines and a "199" closing row.
  ''' </summary>
  Private Shared Function MatrixToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

    ' The given name keeps its folder and base name; only the extension becomes .mbx, and that
    ' final path is what the method returns.
    FileName = System.IO.Path.ChangeExtension(FileName, ".mbx")

    Dim FileWriter As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

    ' With this format, "n" turns 1234.5 into "1234.50" and -1234.5 into "-1234.50", whatever the
    ' machine's regional settings are.
    Dim curNF = New System.Globalization.NumberFormatInfo
    curNF.NumberDecimalDigits = 2
    curNF.NumberDecimalSeparator = "."
    curNF.NumberGroupSeparator = String.Empty
    curNF.NegativeSign = "-"


    RefreshCurrencies()

    ' Holds customer numbers already written, so a customer shared by many vouchers gets only one
    ' "1000" row.
    Dim CustomersWrited As New List(Of Integer)

    ' This customer pass does not apply the VAT-code and zero-amount filter, so a customer can be
    ' written even when none of its voucher lines is.
    For Each voucher In Vouchers
      If voucher.Customer IsNot Nothing Then
        If Not CustomersWrited.Contains(voucher.Customer.CustomerNo) Then
          CustomersWrited.Add(voucher.Customer.CustomerNo)

          FileWriter.Write("1000")
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.CustomerNo)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Name)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.MailingAddress)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.MailingAddress2)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.MailingZip)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.MailingCity)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Telephone)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Telefax)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Email)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.CompanyNo)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Phone)
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.WriteLine()
        End If
      End If
    Next

    ' Starts at 0, which the header logic treats as "no voucher open yet".
    Dim LastNo As Integer

    For Each voucher In Vouchers
      ' Lines whose amount rounds to zero are dropped: 0.004 becomes 0.00 and is skipped, while
      ' 0.005 becomes 0.01 (away from zero) and is kept.
      If voucher.VatCode >= 0 AndAlso Decimal.Round(voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
        ' A new header is written whenever the voucher number differs from the previous kept line,
        ' so lines of one voucher must be adjacent. A number that comes back later opens a second
        ' header.
        If LastNo <> voucher.VoucherNo Then
          ' Closes the previous voucher before opening the next one; this is skipped for the first
          ' header because nothing is open yet.
          If LastNo <> 0 Then
            FileWriter.Write("199")
            FileWriter.Write(";")
            FileWriter.WriteLine("Slutt på bilag")
          End If
          FileWriter.Write("100")
          FileWriter.Write(";")
          FileWriter.Write(voucher.VoucherDate.ToString("ddMMyy"))
          FileWriter.Write(";")
          Select Case voucher.VoucherOrigin
            Case VoucherOriginEnum.CashJournal
              FileWriter.WriteLine("Dagsoppgjør (" & voucher.VoucherNo & ")")
            Case VoucherOriginEnum.InvoiceJournal
              FileWriter.WriteLine("Faktura (" & voucher.VoucherNo & ")")
            Case VoucherOriginEnum.WebJournal
              FileWriter.WriteLine("Webshopbetaling (" & voucher.VoucherNo & ")")
            Case Else
              FileWriter.WriteLine("Bilag fra GaldeRel (" & voucher.VoucherNo & ")")
          End Select

          LastNo = voucher.VoucherNo
        End If

        FileWriter.Write("110")
        FileWriter.Write(";")

        ' Customer lines post to the fixed account 1500 and carry the customer account in the
        ' third column. Other lines put their own account in the first column and leave the third
        ' empty, so both branches write the same number of columns.
        If voucher.AccountType = AccountTypeEnum.Customer Then
          FileWriter.Write(1500)
          FileWriter.Write(";")
          If voucher.Department <> 0 Then
            FileWriter.Write(voucher.Department)
          End If
          FileWriter.Write(";")
          FileWriter.Write(voucher.Account)
        Else
          FileWriter.Write(voucher.Account)
          FileWriter.Write(";")
          If voucher.Department <> 0 Then
            FileWriter.Write(voucher.Department)
          End If
          FileWriter.Write(";")
        End If

        FileWriter.Write(";")

        ' Writes the gross amount, signed as stored, with the fixed two-decimal format.
        FileWriter.Write(voucher.BrtoAmount.ToString("n", curNF))

        FileWriter.Write(";")

        ' VAT column: code 0 uses the voucher's free text code or "0". Other codes use the cached
        ' VAT entry's external code. When that is empty, the percentage picks the value: -5 gives
        ' "13", -4 gives "33", anything else "3".
        If voucher.VatCode = 0 Then
          If voucher.FreeVatCode <> String.Empty Then
            FileWriter.Write(voucher.FreeVatCode)
          Else
            FileWriter.Write("0")
          End If
        Else
          If Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode <> String.Empty Then
            FileWriter.Write(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode)
          Else
            Select Case Cache(Of Vat).GetID(voucher.VatCode).Percentage
              Case -5
                FileWriter.Write("13")
              Case -4
                FileWriter.Write("33")
              Case Else
                FileWriter.Write("3")
            End Select
          End If
        End If

        FileWriter.Write(";")
        If voucher.InvoiceNo > 0 Then
          FileWriter.Write(voucher.InvoiceNo)
        End If
        FileWriter.Write(";")

        ' Only customer lines repeat the voucher number here; other lines leave the column empty.
        If voucher.AccountType = AccountTypeEnum.Customer Then
          FileWriter.Write(voucher.VoucherNo)
        End If
        FileWriter.Write(";")

        FileWriter.Write(voucher.Description)
        FileWriter.Write(";")
        If voucher.Project <> 0 Then
          FileWriter.Write(voucher.Project)
        End If
        FileWriter.WriteLine()
      End If
    Next

    ' Closes the last open voucher. This row is written without a trailing line break.
    If LastNo <> 0 Then
      FileWriter.Write("199")
      FileWriter.Write(";")
      FileWriter.Write("Slutt på bilag")
    End If

    FileWriter.Close()


    Return FileName
  End Function


  ''' <summary>
  ''' Writes vouchers as comma-separated transaction rows to FileName, and distinct customers to a
  ''' companion file. The companion path is returned first, and only if a customer row was written.
  ''' </summary>
  Private Shared Function Sage50ToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As List(Of String)

    Dim S As New Setup
    ' ChangeExtension replaces the original extension, so "C:\exp\day.txt" gives
    ' "C:\exp\day-Customers.csv".
    Dim CFileName As String = System.IO.Path.ChangeExtension(FileName, "-Customers.csv")

    Dim FileWriter As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    ' Both files are created up front, so the customer file exists on disk even when it ends up
    ' empty and is left out of the returned list.
    Dim CFileWriter As New System.IO.StreamWriter(CFileName, False, System.Text.Encoding.GetEncoding(1252))

    Dim CustomersWrited As New List(Of Integer)

    Dim curNF = New System.Globalization.NumberFormatInfo
    curNF.NumberDecimalDigits = 2
    curNF.NumberDecimalSeparator = "."
    curNF.NumberGroupSeparator = String.Empty
    curNF.NegativeSign = "-"

    For Each voucher In Vouchers
      ' Unlike MatrixToDisk, customers are collected inside the filtered loop, so a customer is
      ' written only if at least one of its lines passes the VAT-code and amount check.
      If voucher.VatCode >= 0 AndAlso Decimal.Round(voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then


        If voucher.Customer IsNot Nothing Then
          ' The first voucher seen for a customer number supplies the written details; later
          ' vouchers for the same customer are ignored.
          If Not CustomersWrited.Contains(voucher.Customer.CustomerNo) Then
            CustomersWrited.Add(voucher.Customer.CustomerNo)

            CFileWriter.WriteLine(MakeFields(","c, New String() {CStr(voucher.Customer.CustomerNo),
                                                   voucher.Customer.Name,
                                                   voucher.Customer.MailingAddress,
                                                   voucher.Customer.MailingAddress2,
                                                   String.Empty,
                                                   voucher.Customer.MailingZip & " " & voucher.Customer.MailingCity,
                                                   voucher.Customer.MailingCountry.Name,
                                                   voucher.Customer.Contact,
                                                   voucher.Customer.Telephone,
                                                   voucher.Customer.Telefax,
                                                   String.Empty,
                                                   String.Empty,
                                                   String.Empty,
                                                   String.Empty,
                                                   voucher.Customer.CompanyNo
                                                   }))
          End If
        End If


        ' Picks the transaction type from account kind and sign. Customer lines give SC when
        ' negative and SI otherwise; other lines give JC when negative and JD otherwise. An amount
        ' of exactly 0 never reaches here because of the filter.
        If voucher.AccountType = AccountTypeEnum.Customer Then
          If voucher.Amount < 0 Then
            FileWriter.Write("SC")
          Else
            FileWriter.Write("SI")
          End If
        Else
          If voucher.Amount < 0 Then
            FileWriter.Write("JC")
          Else
            FileWriter.Write("JD")
          End If
        End If
        FileWriter.Write(",")
        FileWriter.Write(voucher.Account)
        FileWriter.Write(",")
        FileWriter.Write("")
        FileWriter.Write(",")
        FileWriter.Write("")
        FileWriter.Write(",")
        ' The "/" in this pattern is replaced by the current culture's date separator, so the
        ' written separator follows the machine's regional settings.
        FileWriter.Write(voucher.VoucherDate.ToString("dd/MM/yyyy"))
        FileWriter.Write(",")
        If voucher.AccountType = AccountTypeEnum.Customer Then
          FileWriter.Write(voucher.VoucherNo)
        End If
        FileWriter.Write(",")
        FileWriter.Write(voucher.Description)
        FileWriter.Write(",")
        ' The accounting amount is written here, not the gross amount used by the other writers.
        FileWriter.Write(voucher.AccountingAmount.ToString("n", curNF))
        FileWriter.Write(",")

        ' VAT codes are forced to exactly two characters: "5" becomes "5 " and "ABC" becomes "AB".
        ' The defaults are T1 for a coded VAT line without an external code and T0 for the rest.
        If voucher.VatCode > 0 Then
          If Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode <> String.Empty Then
            FileWriter.Write(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode.PadRight(2).Substring(0, 2))
          Else
            FileWriter.Write("T1")
          End If
        Else
          If voucher.FreeVatCode <> String.Empty Then
            FileWriter.Write(voucher.FreeVatCode.PadRight(2).Substring(0, 2))
          Else
            FileWriter.Write("T0")
          End If
        End If
        FileWriter.Write(",")
        FileWriter.Write(voucher.AccoutingVatAmount)
        FileWriter.Write(",")
        ' An exchange rate is written only when a currency code is set and GetCurrency finds it.
        ' It is the local amount divided by the currency amount, so 1050 over 100 gives "10.50".
        ' Otherwise the column stays empty.
        If Not String.IsNullOrEmpty(voucher.Currency) Then
          Dim cur As Currency = GetCurrency(voucher.Currency)
          If cur IsNot Nothing Then
            FileWriter.Write((voucher.Amount / voucher.CurrencyAmount).ToString("n", curNF))
          End If
        End If
        FileWriter.Write(",")
        FileWriter.Write("")
        FileWriter.Write(",")
        ' Every row ends with the same fixed source tag.
        FileWriter.Write("GaldeRel")
        FileWriter.WriteLine()
      End If
    Next

    FileWriter.Close()
    CFileWriter.Close()

    ' The customer file is listed before the transaction file.
    Dim retVal As New List(Of String)
    If CustomersWrited.Count > 0 Then
      retVal.Add(CFileName)
    End If
    retVal.Add(FileName)

    Return retVal

  End Function

  ''' <summary>
  ''' Writes one semicolon row per kept voucher line in a wide fixed-column layout. Empty columns
  ''' are kept as bare separators, so every row has the same number of fields.
  ''' </summary>
  Private Shared Function XLEDGERToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

    Dim S As New Setup

    ' When the PostVat setting is on, only the file name gets the "GL02_" prefix, so
    ' "C:\exp\a.txt" becomes "C:\exp\GL02_a.txt".
    If S.PostVat Then FileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(FileName), "GL02_" & System.IO.Path.GetFileName(FileName))

    Dim FileWriter As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

    Dim curNF = New System.Globalization.NumberFormatInfo
    curNF.NumberDecimalDigits = 2
    curNF.NumberDecimalSeparator = "."
    curNF.NumberGroupSeparator = String.Empty
    curNF.NegativeSign = "-"

    For Each voucher In Vouchers
      If voucher.VatCode >= 0 AndAlso Decimal.Round(voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
        FileWriter.Write("GaldeRel")
        FileWriter.Write(";")

        FileWriter.Write(";")

        ' The voucher type comes from Setup: customer lines use the credit-note type when negative
        ' and the invoice type otherwise; all other lines use the general type.
        If voucher.AccountType = AccountTypeEnum.Customer Then
          If voucher.Amount < 0 Then
            FileWriter.Write(S.VoucherTypeCreditNote)
          Else
            FileWriter.Write(S.VoucherTypeInvoice)
          End If
        Else
          FileWriter.Write(S.VoucherTypeGeneral)
        End If
        FileWriter.Write(";")
        FileWriter.Write(voucher.VoucherNo)
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(voucher.VoucherDate.ToString("yyyyMMdd"))
        FileWriter.Write(";")
        ' As in MatrixToDisk, customer lines post to account 1500 and their own account appears
        ' further along, in the customer-account column.
        If voucher.AccountType = AccountTypeEnum.Customer Then
          FileWriter.Write(1500)
        Else
          FileWriter.Write(voucher.Account)
        End If
        FileWriter.Write(";")
        FileWriter.Write(";")
        If voucher.Department <> 0 Then
          FileWriter.Write(voucher.Department)
        End If
        FileWriter.Write(";")
        If voucher.Project <> 0 Then
          FileWriter.Write(voucher.Project)
        End If
        FileWriter.Write(";")
        FileWriter.Write(";")
        If voucher.AccountType = AccountTypeEnum.Customer Then
          FileWriter.Write(voucher.Account)
        End If
        FileWriter.Write(";")
        If voucher.Customer IsNot Nothing Then
          FileWriter.Write(voucher.Customer.Name)
        End If
        FileWriter.Write(";")
        ' The three payment columns (date, number, due date) are filled only when a due date
        ' exists. The KID code between them is always written.
        If voucher.DueDate.HasValue Then
          FileWriter.Write(voucher.VoucherDate.ToString("yyyyMMdd"))
        End If
        FileWriter.Write(";")
        If voucher.DueDate.HasValue Then
          FileWriter.Write(voucher.VoucherNo)
        End If
        FileWriter.Write(";")
        FileWriter.Write(voucher.KidCode)
        FileWriter.Write(";")
        If voucher.DueDate.HasValue Then
          FileWriter.Write(voucher.DueDate.Value.ToString("yyyyMMdd"))
        End If
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(voucher.Description)
        FileWriter.Write(";")
        ' With VAT code 0, only sales lines get a code (the free code or "0"); other account types
        ' leave the column empty.
        If voucher.VatCode = 0 Then
          If voucher.AccountType = AccountTypeEnum.Sales Then
            If String.IsNullOrWhiteSpace(voucher.FreeVatCode) Then
              FileWriter.Write("0")
            Else
              FileWriter.Write(voucher.FreeVatCode)
            End If
          Else

          End If
        Else
          If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode) Then
            ' Without an external code, the percentage picks the code by range: 12 gives "22", 15
            ' gives "21", and 25 gives "2".
            Select Case Cache(Of Vat).GetID(voucher.VatCode).Percentage
              Case Is < 14 : FileWriter.Write("22")
              Case Is < 22 : FileWriter.Write("21")
              Case Else : FileWriter.Write("2")
            End Select
          Else
            FileWriter.Write(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode)
          End If
        End If


        FileWriter.Write(";")
        ' Both branches write two columns, either two empty ones or the accounting currency code
        ' and the currency amount, so later columns stay aligned.
        Dim cur As Currency = GetCurrency(voucher.Currency)
        If cur Is Nothing Then
          FileWriter.Write(";")
        Else
          FileWriter.Write(cur.AccountingCurrencyCode)
          FileWriter.Write(";")
          FileWriter.Write(voucher.CurrencyAmount.ToString("n", curNF))
        End If
        FileWriter.Write(";")
        FileWriter.Write(voucher.BrtoAmount.ToString("n", curNF))
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")

        ' Non-customer lines, and customer lines without a customer record, get 15 empty columns;
        ' the Else branch also writes 15 separators across its fields.
        If voucher.AccountType <> AccountTypeEnum.Customer OrElse voucher.Customer Is Nothing Then
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(";")
        Else
          FileWriter.Write(UBL.GetOnlyDigits(voucher.Customer.CompanyNo))
          FileWriter.Write(";")
          ' When the visiting address is blank, the mailing address fills the first address block
          ' and the second block stays empty. Otherwise the visiting address comes first, with an
          ' empty second line, and the mailing address goes into the second block.
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), voucher.Customer.MailingAddress, voucher.Customer.VisitingAddress))
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), voucher.Customer.MailingAddress2, String.Empty))
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), voucher.Customer.MailingZip, voucher.Customer.VisitingZip))
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), voucher.Customer.MailingCity, voucher.Customer.VisitingCity))
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.MailingCountry.Alpha3)
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), String.Empty, voucher.Customer.MailingAddress))
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), String.Empty, voucher.Customer.MailingAddress2))
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), String.Empty, voucher.Customer.MailingZip))
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), String.Empty, voucher.Customer.MailingCity))
          FileWriter.Write(";")
          FileWriter.Write(";")
          FileWriter.Write(If(String.IsNullOrWhiteSpace(voucher.Customer.VisitingAddress), String.Empty, voucher.Customer.MailingCountry.Alpha3))
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Telephone)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Email)
          FileWriter.Write(";")
          FileWriter.Write(voucher.Customer.Contact)
        End If
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        ' Every row ends with the literal "x" after six separators.
        FileWriter.Write("x")
        FileWriter.WriteLine()
      End If
    Next

    FileWriter.Close()


    Return FileName
  End Function


  ''' <summary>
  ''' Restructures cash-journal vouchers and collects per-voucher customer, due date, KID and
  ''' customer total. It then sorts the list and writes every non-customer line as a quoted,
  ''' comma-separated row with those collected values.
  ''' </summary>
  Private Shared Function AgroToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

    Dim S As New Setup

    ' Cash-journal numbers are shifted so they cannot collide with other vouchers: voucher 42
    ' becomes (42 + 1000000) * 1000 = 1000042000. The last three digits leave room for per-line
    ' renumbering.
    Dim CashVoucherOffset As Integer = 1000000
    Dim DifferenceAccount As Integer = S.SelviFenDifferenceAccount

    Dim curNF = New System.Globalization.NumberFormatInfo
    curNF.NumberDecimalDigits = 2
    curNF.NumberDecimalSeparator = "."
    curNF.NumberGroupSeparator = String.Empty
    curNF.NegativeSign = "-"

    ' Fallback customer for lines with no customer of their own; only its number is set from
    ' Setup.
    Dim Cashcustomer As New Customer
    Cashcustomer.CustomerNo = S.CashCustomer

    FileName = System.IO.Path.ChangeExtension(FileName, ".csv")

    Dim FileWriter As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

    ' The dictionaries are keyed by voucher number after renumbering, and the second loop reads
    ' them with the same keys.
    Dim LastCashVoucherNoChanged As New Dictionary(Of Integer, Integer)
    Dim CashVoucherCustomer As New Dictionary(Of Integer, Customer)
    Dim CashVoucherDueDate As New Dictionary(Of Integer, Date)
    Dim CashVoucherKidCode As New Dictionary(Of Integer, String)
    Dim CashVoucherAmount As New Dictionary(Of Integer, Decimal)
    Dim NewVouchers As New List(Of Voucher)


    For Each voucher In Vouchers

      ' Changes the caller's voucher: a department of 0 is written as 70.
      If voucher.Department = 0 Then
        voucher.Department = 70
      End If

      If voucher.VoucherOrigin = VoucherOriginEnum.CashJournal Then
        voucher.VoucherNo += CashVoucherOffset
        voucher.VoucherNo *= 1000

        ' Each cash customer line is replaced in the output by two difference-account lines. One
        ' keeps the shifted number and the original amount; the other takes the next free
        ' sub-number with the amount negated. Customer lines themselves are never written.
        If voucher.AccountType = AccountTypeEnum.Customer Then

          Dim NewVoucher As Voucher = voucher.GetCopy
          NewVoucher.Account = S.SelviFenDifferenceAccount
          NewVoucher.AccountType = AccountTypeEnum.CashBankOther
          NewVoucher.Customer = Nothing
          NewVouchers.Add(NewVoucher)

          ' The first customer line on base 1000042000 moves to 1000042001 and a second one to
          ' 1000042002. The entry always stores the last number handed out for that base.
          If LastCashVoucherNoChanged.ContainsKey(voucher.VoucherNo) Then
            LastCashVoucherNoChanged(voucher.VoucherNo) += 1
          Else
            LastCashVoucherNoChanged.Add(voucher.VoucherNo, voucher.VoucherNo + 1)
          End If

          voucher.VoucherNo = LastCashVoucherNoChanged(voucher.VoucherNo)

          ' Records the customer account as the customer number for the new sub-number. Each
          ' sub-number is new, so this Add does not hit an existing key.
          CashVoucherCustomer.Add(voucher.VoucherNo, New Customer)
          CashVoucherCustomer(voucher.VoucherNo).CustomerNo = voucher.Account

          ' This copy is taken after renumbering, so it carries the sub-number, and the negated
          ' amount balances the first copy.
          NewVoucher = voucher.GetCopy
          NewVoucher.Account = S.SelviFenDifferenceAccount
          NewVoucher.Amount = -NewVoucher.Amount
          NewVoucher.Customer = Nothing
          NewVoucher.AccountType = AccountTypeEnum.CashBankOther
          NewVouchers.Add(NewVoucher)

        End If
      Else
        ' For other vouchers, the first customer and due date seen per voucher number are kept.
        ' KID codes use Add, which throws if a second line of the same voucher also has one.
        If voucher.Customer IsNot Nothing Then
          If Not CashVoucherCustomer.ContainsKey(voucher.VoucherNo) Then
            CashVoucherCustomer.Add(voucher.VoucherNo, voucher.Customer)
          End If
        End If
        If voucher.DueDate.HasValue Then
          If Not CashVoucherDueDate.ContainsKey(voucher.VoucherNo) Then CashVoucherDueDate.Add(voucher.VoucherNo, voucher.DueDate.Value)
        End If
        If Not String.IsNullOrEmpty(voucher.KidCode) Then
          CashVoucherKidCode.Add(voucher.VoucherNo, voucher.KidCode)
        End If

        ' Sums the gross amounts of the customer lines per voucher; the sum is written as the
        ' voucher total on every row of that voucher.
        If voucher.AccountType = AccountTypeEnum.Customer Then
          If CashVoucherAmount.ContainsKey(voucher.VoucherNo) Then
            CashVoucherAmount(voucher.VoucherNo) += voucher.BrtoAmount
          Else
            CashVoucherAmount.Add(voucher.VoucherNo, voucher.BrtoAmount)
          End If
        End If
      End If
    Next

    ' The generated lines are added to the caller's list, not to a copy, so the list grows by two
    ' entries per cash customer line.
    For Each voucher In NewVouchers
      Vouchers.Add(voucher)
    Next


    Dim LastVoucherNo As Integer = 0
    Dim LastVoucherNo2 As Integer = 0
    Dim rowCount As Integer
    ' Sorts with Voucher's own ordering. The row counter below assumes this puts lines with equal
    ' voucher numbers next to each other.
    Vouchers.Sort()
    For Each voucher In Vouchers

      If voucher.VatCode >= 0 AndAlso Decimal.Round(voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

        If voucher.AccountType <> AccountTypeEnum.Customer Then

          ' The row index restarts at 1 whenever the voucher number changes and counts up while it
          ' repeats.
          If voucher.VoucherNo <> LastVoucherNo2 Then
            rowCount = 1
            LastVoucherNo2 = voucher.VoucherNo
          Else
            rowCount += 1
          End If

          FileWriter.Write(voucher.VoucherNo)
          FileWriter.Write(",")
          FileWriter.Write(voucher.VoucherDate.ToString("yyyyMMdd"))
          FileWriter.Write(",")
          FileWriter.Write(rowCount)
          FileWriter.Write(",""")
          ' Builds a dotted account string: account 3000, department 70, project 0 and object 5
          ' give "3000.70.0.005".
          FileWriter.Write(voucher.Account.ToString("0000") & "." & voucher.Department.ToString("00") & "." & voucher.Project.ToString("0") & "." & voucher.AcObject.ToString("000"))
          FileWriter.Write(""",""")
          ' Same two-character VAT rule as Sage 50, with "03" and "00" as the defaults.
          If voucher.VatCode > 0 Then
            If Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode <> String.Empty Then
              FileWriter.Write(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode.PadRight(2).Substring(0, 2))
            Else
              FileWriter.Write("03")
            End If
          Else
            If voucher.FreeVatCode <> String.Empty Then
              FileWriter.Write(voucher.FreeVatCode.PadRight(2).Substring(0, 2))
            Else
              FileWriter.Write("00")
            End If
          End If

          FileWriter.Write(""",""")
          FileWriter.Write(voucher.Description)
          FileWriter.Write(""",")
          ' The sign is flipped and four decimals are written, so an amount of 125.5 becomes
          ' "-125.5000".
          FileWriter.Write((-voucher.Amount).ToString("0.0000", curNF))
          FileWriter.Write(",")
          ' The sign flag is the opposite of the amount's sign: "1.00" for negative amounts and
          ' "-1.00" for zero or positive ones.
          If voucher.Amount < 0 Then
            FileWriter.Write("1.00")
          Else
            FileWriter.Write("-1.00")
          End If
          FileWriter.Write(",")

          ' The customer comes from the voucher itself, then from the per-number map, then from
          ' the fallback cash customer. The same order is used for the name and address block
          ' below.
          If voucher.Customer IsNot Nothing Then
            FileWriter.Write(voucher.Customer.CustomerNo)
          Else
            If CashVoucherCustomer.ContainsKey(voucher.VoucherNo) Then
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).CustomerNo)
            Else
              FileWriter.Write(Cashcustomer.CustomerNo)
            End If
          End If

          FileWriter.Write(",")
          ' Without a stored due date, the voucher date is written as the due date, and the day
          ' count below is 0.
          If CashVoucherDueDate.ContainsKey(voucher.VoucherNo) Then
            FileWriter.Write(CashVoucherDueDate(voucher.VoucherNo).ToString("yyyyMMdd"))
          Else
            FileWriter.Write(voucher.VoucherDate.ToString("yyyyMMdd"))
          End If
          FileWriter.Write(",")
          If CashVoucherKidCode.ContainsKey(voucher.VoucherNo) Then
            FileWriter.Write(CashVoucherKidCode(voucher.VoucherNo))
          End If
          FileWriter.Write(",")
          FileWriter.Write("0")
          FileWriter.Write(",")
          FileWriter.Write(",")
          FileWriter.Write(",""")

          If voucher.Customer IsNot Nothing Then
            FileWriter.Write(voucher.Customer.Name)
            FileWriter.Write(""",""")
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.MailingAddress)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.MailingAddress2)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.MailingZip)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.MailingCity)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.Telephone)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.Phone)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.Email)
            FileWriter.Write(""",""")
            FileWriter.Write(voucher.Customer.Contact)
          Else
            If CashVoucherCustomer.ContainsKey(voucher.VoucherNo) Then
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).Name)
              FileWriter.Write(""",""")
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).MailingAddress)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).MailingAddress2)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).MailingZip)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).MailingCity)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).Telephone)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).Phone)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).Email)
              FileWriter.Write(""",""")
              FileWriter.Write(CashVoucherCustomer(voucher.VoucherNo).Contact)
            Else
              FileWriter.Write(Cashcustomer.Name)
              FileWriter.Write(""",""")
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.MailingAddress)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.MailingAddress2)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.MailingZip)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.MailingCity)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.Telephone)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.Phone)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.Email)
              FileWriter.Write(""",""")
              FileWriter.Write(Cashcustomer.Contact)
            End If
          End If
          FileWriter.Write(""",")

          ' The payment term is the number of days from voucher date to due date, so 1 March to 15
          ' March gives 14.
          If CashVoucherDueDate.ContainsKey(voucher.VoucherNo) Then
            FileWriter.Write(DateDiff(DateInterval.Day, voucher.VoucherDate, CashVoucherDueDate(voucher.VoucherNo)))
          Else
            FileWriter.Write(0)
          End If
          FileWriter.Write(",")

          ' Voucher numbers with no customer lines get "0.00".
          If CashVoucherAmount.ContainsKey(voucher.VoucherNo) Then
            FileWriter.Write(CashVoucherAmount(voucher.VoucherNo).ToString("0.00", curNF))
          Else
            FileWriter.Write("0.00")
          End If
          FileWriter.Write(",")

          ' The last column repeats the voucher number only on negative lines and is empty
          ' otherwise.
          If voucher.Amount < 0 Then
            FileWriter.Write(voucher.VoucherNo)
          End If

          FileWriter.WriteLine()
        End If
      End If
    Next

    FileWriter.Close()


    Return FileName
  End Function


End Class
