' Writes a list of Voucher records to disk in one of three text layouts: semicolon-separated,
' comma-separated with quoted text fields, or fixed-width. Each function opens a StreamWriter in
' code page 1252 that overwrites the file. Each builds a NumberFormatInfo with "." as decimal
' separator and no grouping, so amounts do not depend on the machine culture. Each skips vouchers
' whose VatCode is negative or whose Amount rounds to zero, and returns the path it wrote.
' AgroToDisk works in two passes: it first collects lookups by voucher number and appends
' generated vouchers to the caller's list, then sorts and writes.
Imports System.Globalization
Imports System.IO

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Writes one semicolon-separated line per kept voucher to FileName as given, with no extension
    ''' change, and returns that same path.
    ''' </summary>
    Private Shared Function XLEDGERToDisk(ByVal FileName As String, ByVal Vouchers As System.Collections.Generic.List(Of Voucher)) As String

        Dim Setup As New Setup

        Dim f As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        ' With the "n" format these settings give two decimals, no thousands separator and a
        ' leading minus, so -1234.5 is written as "-1234.50".
        Dim formatProvider As New System.Globalization.NumberFormatInfo()
        formatProvider.NumberDecimalDigits = 2
        formatProvider.NumberDecimalSeparator = "."
        formatProvider.NumberGroupSeparator = String.Empty
        formatProvider.NegativeSign = "-"

        For Each v As Voucher In Vouchers

            ' Rounding away from zero to two decimals means an Amount of 0.004 is skipped while
            ' 0.005 becomes 0.01 and is written.
            If v.VatCode >= 0 AndAlso Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                f.Write("GaldeRel")
                f.Write(";")
                f.Write(";")
                ' Customer lines choose the credit-note or invoice type by the sign of Amount; all
                ' other lines use the general type.
                If v.AccountType = AccountTypeEnum.Customer Then
                    If v.Amount < 0 Then
                        f.Write(Setup.VoucherTypeCreditNote)
                    Else
                        f.Write(Setup.VoucherTypeInvoice)
                    End If
                Else
                    f.Write(Setup.VoucherTypeGeneral)
                End If
                f.Write(";")
                f.Write(v.VoucherNo)
                f.Write(";")
                f.Write(";")
                f.Write(";")
                f.Write(v.VoucherDate.ToString("yyyyMMdd"))
                f.Write(";")
                ' Customer lines post to the fixed account 1500, and their own Account value is
                ' written further on in the customer-number field.
                If v.AccountType = AccountTypeEnum.Customer Then
                    f.Write(1500)
                Else
                    f.Write(v.Account)
                End If
                f.Write(";")
                f.Write(";")

                ' A zero Department or Project leaves its field empty instead of writing "0".
                If v.Department <> 0 Then
                    f.Write(v.Department)
                End If

                f.Write(";")

                If v.Project <> 0 Then
                    f.Write(v.Project)
                End If

                f.Write(";")
                f.Write(";")

                If v.AccountType = AccountTypeEnum.Customer Then
                    f.Write(v.Account)
                End If
                f.Write(";")

                If v.Customer IsNot Nothing Then
                    f.Write(v.Customer.Name)
                End If
                f.Write(";")


                ' When a due date exists, two fields carry VoucherDate and VoucherNo; the due date
                ' itself is written two fields later.
                If v.DueDate.HasValue Then
                    f.Write(v.VoucherDate.ToString("yyyyMMdd"))
                End If
                f.Write(";")

                If v.DueDate.HasValue Then
                    f.Write(v.VoucherNo)
                End If
                f.Write(";")
                ' KidCode is written without a check, and a Nothing string makes TextWriter.Write
                ' output nothing, which leaves the field empty.
                f.Write(v.KidCode)
                f.Write(";")

                If v.DueDate.HasValue Then
                    f.Write(v.DueDate.Value.ToString("yyyyMMdd"))
                End If
                f.Write(";")
                f.Write(";")

                f.Write(";")
                f.Write(v.Description)
                f.Write(";")

                ' VatCode 0 uses FreeVatCode, or "0" when that is empty. Any positive code is
                ' looked up in the Vat cache for its ExternalVatCode, with "2" written when that
                ' is empty.
                Select Case v.VatCode
                    Case 0
                        If v.FreeVatCode <> String.Empty Then
                            f.Write(v.FreeVatCode)
                        Else
                            f.Write("0")
                        End If
                    Case Else
                        If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                            f.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
                        Else
                            f.Write("2")
                        End If
                End Select

                f.Write(";")

                ' Without a currency, this single separator and the one after the If leave both
                ' the currency-code and currency-amount fields empty. This keeps the column count
                ' the same as when a currency is found.
                Dim Cur = GetCurrency(v.Currency)

                If Cur Is Nothing Then
                    f.Write(";")
                Else
                    f.Write(Cur.AccountingCurrencyCode)
                    f.Write(";")
                    f.Write(v.CurrencyAmount.ToString("n", formatProvider))
                End If

                f.Write(";")

                f.Write(v.BrtoAmount.ToString("n", formatProvider))

                f.Write(";")
                f.Write(";")
                f.Write(";")

                ' Both branches write exactly 15 separators, so the rows stay column-aligned
                ' whether or not customer details are filled in.
                If v.AccountType <> AccountTypeEnum.Customer OrElse v.Customer Is Nothing Then
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                    f.Write(";")
                Else
                    f.Write(v.Customer.CompanyNo)
                    f.Write(";")
                    ' A blank VisitingAddress puts the mailing address, address2, zip and city in
                    ' the first address block and leaves the second block empty. Otherwise the
                    ' visiting address fills the first block and the mailing address moves to the
                    ' second block.
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), v.Customer.MailingAddress, v.Customer.VisitingAddress))
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), v.Customer.MailingAddress2, String.Empty))
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), v.Customer.MailingZip, v.Customer.VisitingZip))
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), v.Customer.MailingCity, v.Customer.VisitingCity))
                    f.Write(";")
                    f.Write(";")
                    f.Write(v.Customer.MailingCountry.Alpha3)
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), String.Empty, v.Customer.MailingAddress))
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), String.Empty, v.Customer.MailingAddress2))
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), String.Empty, v.Customer.MailingZip))
                    f.Write(";")
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), String.Empty, v.Customer.MailingCity))
                    f.Write(";")
                    f.Write(";") 'state
                    f.Write(If(String.IsNullOrWhiteSpace(v.Customer.VisitingAddress), String.Empty, v.Customer.MailingCountry.Alpha3))
                    f.Write(";")
                    f.Write(v.Customer.Telephone)
                    f.Write(";")
                    f.Write(v.Customer.Email)
                    f.Write(";")
                    f.Write(v.Customer.Contact)
                End If

                ' Six empty trailing fields close every line before the line break.
                f.Write(";")
                f.Write(";")
                f.Write(";")
                f.Write(";")
                f.Write(";")
                f.Write(";")

                f.WriteLine()
            End If

        Next

        ' Close flushes buffered text to the file before the path is returned.
        f.Close()

        Return FileName

    End Function

    ''' <summary>
    ''' Writes a .csv file with one line per non-customer voucher. Customer data, due dates, KID
    ''' codes and gross totals are looked up by voucher number. Department, VoucherNo and the list
    ''' itself are changed on the caller's objects.
    ''' </summary>
    Private Shared Function AgroToDisk(ByVal FileName As String, ByVal Vouchers As System.Collections.Generic.List(Of Voucher)) As String

        Dim Setup As New Setup
        ' Added to cash-journal voucher numbers before they are multiplied by 1000, which moves
        ' them into a separate numbering range.
        Dim VoucherNoDiff = 1000000

        Dim SelviFenDifferenceAccount = Setup.SelviFenDifferenceAccount

        Dim formatProvider As New System.Globalization.NumberFormatInfo()
        formatProvider.NumberDecimalDigits = 2
        formatProvider.NumberDecimalSeparator = "."
        formatProvider.NumberGroupSeparator = String.Empty
        formatProvider.NegativeSign = "-"

        ' Fallback customer used when neither the line nor its voucher number has one; only
        ' CustomerNo is set here.
        Dim c As New Customer
        c.CustomerNo = Setup.CashCustomer

        ' The extension is forced to .csv, and the returned path reflects this change.
        FileName = Path.ChangeExtension(FileName, ".csv")
        Dim f As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        ' Maps a shifted cash-journal voucher number to the last sub-number handed out for it.
        Dim DifferenceCashPaymentVoucher As New Dictionary(Of Integer, Integer)
        Dim VoucherCustomer As New Dictionary(Of Integer, Customer)
        Dim VoucherDueDate As New Dictionary(Of Integer, Date)
        Dim VoucherKid As New Dictionary(Of Integer, String)
        Dim VoucherPaymentTransactionAmount As New Dictionary(Of Integer, Decimal)

        Dim Processedvouchers As New List(Of Voucher)

        For Each v As Voucher In Vouchers

            ' A zero Department is replaced with 70 on the voucher object itself, so the composite
            ' account string always has a department.
            If v.Department = 0 Then v.Department = 70

            ' For example, voucher 42 becomes (42 + 1000000) * 1000 = 1000042000, which leaves
            ' room for sub-numbers 1000042001, 1000042002 and so on.
            If v.VoucherOrigin = VoucherOriginEnum.CashJournal Then
                v.VoucherNo += VoucherNoDiff
                v.VoucherNo *= 1000

                ' A cash-journal customer line produces two copies on the difference account. The
                ' first keeps the base number and the original amount. The second gets the new
                ' sub-number and the negated amount. The customer line itself moves to the
                ' sub-number and is later skipped when writing.
                If v.AccountType = AccountTypeEnum.Customer Then

                    Dim cp As Voucher = v.GetCopy
                    cp.Account = Setup.SelviFenDifferenceAccount
                    cp.AccountType = AccountTypeEnum.CashBankOther
                    cp.Customer = Nothing
                    Processedvouchers.Add(cp)

                    ' The first customer line under base 1000042000 maps it to 1000042001, and a
                    ' second line raises the mapping to 1000042002, so each customer line gets its
                    ' own number.
                    If DifferenceCashPaymentVoucher.ContainsKey(v.VoucherNo) Then
                        DifferenceCashPaymentVoucher(v.VoucherNo) += 1
                    Else
                        DifferenceCashPaymentVoucher.Add(v.VoucherNo, v.VoucherNo + 1)
                    End If

                    v.VoucherNo = DifferenceCashPaymentVoucher(v.VoucherNo)

                    ' The lookup customer for the sub-number carries only CustomerNo, taken from
                    ' the line's Account; its name and address fields are those of a new Customer.
                    VoucherCustomer.Add(v.VoucherNo, New Customer)
                    VoucherCustomer(v.VoucherNo).CustomerNo = v.Account

                    cp = v.GetCopy
                    cp.Account = Setup.SelviFenDifferenceAccount
                    cp.Amount = -cp.Amount
                    cp.Customer = Nothing
                    cp.AccountType = AccountTypeEnum.CashBankOther
                    Processedvouchers.Add(cp)

                End If

            Else

                ' For ordinary vouchers, the first Customer and the first due date seen for a
                ' voucher number are kept, and later ones are ignored.
                If v.Customer IsNot Nothing AndAlso Not VoucherCustomer.ContainsKey(v.VoucherNo) Then
                    VoucherCustomer.Add(v.VoucherNo, v.Customer)
                End If

                If v.DueDate.HasValue AndAlso Not VoucherDueDate.ContainsKey(v.VoucherNo) Then
                    VoucherDueDate.Add(v.VoucherNo, v.DueDate.Value)
                End If

                ' This uses Add without a ContainsKey check, so a second non-empty KidCode under
                ' the same voucher number raises an ArgumentException.
                If Not String.IsNullOrEmpty(v.KidCode) Then
                    VoucherKid.Add(v.VoucherNo, v.KidCode)
                End If

                ' Sums the gross amounts of all customer lines per voucher number; the total is
                ' written on every line of that voucher.
                If v.AccountType = AccountTypeEnum.Customer Then
                    If VoucherPaymentTransactionAmount.ContainsKey(v.VoucherNo) Then
                        VoucherPaymentTransactionAmount(v.VoucherNo) += v.BrtoAmount
                    Else
                        VoucherPaymentTransactionAmount.Add(v.VoucherNo, v.BrtoAmount)
                    End If
                End If

            End If

        Next

        ' The generated copies are appended only after the first loop, because adding to Vouchers
        ' while For Each enumerates it would throw an InvalidOperationException.
        For Each v As Voucher In Processedvouchers
            Vouchers.Add(v)
        Next

        Dim n As Integer = 0
        Dim vn As Integer = 0
        ' The line counter n restarts at 1 whenever VoucherNo differs from the previous written
        ' line, so the numbering depends on the order Sort leaves.
        Vouchers.Sort()

        For Each v As Voucher In Vouchers

            If v.VatCode >= 0 AndAlso Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                ' Customer lines are never written themselves; their data reaches the file only
                ' through the lookups filled above.
                If v.AccountType = AccountTypeEnum.Customer Then Continue For

                If v.VoucherNo <> vn Then
                    n = 1
                    vn = v.VoucherNo
                Else
                    n += 1
                End If

                f.Write(v.VoucherNo)
                f.Write(",")

                f.Write(v.VoucherDate.ToString("yyyyMMdd"))
                f.Write(",")

                f.Write(n)
                f.Write(",""")
                ' For example, Account 3000, Department 70, Project 5 and AcObject 12 give
                ' "3000.70.5.012".
                f.Write(v.Account.ToString("0000") & "." & v.Department.ToString("00") & "." & v.Project.ToString("0") & "." & v.AcObject.ToString("000")) 'account with product - project and acObject detailing - department
                f.Write(""",""")

                ' PadRight(2).Substring(0, 2) forces exactly two characters, so "5" becomes "5 "
                ' and "123" becomes "12". The fallbacks are "03" for a positive code and "00"
                ' otherwise.
                If v.VatCode > 0 Then
                    If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                        f.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadRight(2).Substring(0, 2))
                    Else
                        f.Write("03")
                    End If
                Else
                    If v.FreeVatCode <> String.Empty Then
                        f.Write(v.FreeVatCode.PadRight(2).Substring(0, 2))
                    Else
                        f.Write("00")
                    End If
                End If
                f.Write(""",""")

                f.Write(v.Description)
                f.Write(""",")

                ' The amount is written negated with four decimals, so an Amount of 125.5 becomes
                ' "-125.5000".
                f.Write((-v.Amount).ToString("0.0000", formatProvider)) 'amount

                f.Write(",")

                ' The indicator has the same sign as the written amount: an Amount of -100 writes
                ' "100.0000" followed by "1.00".
                If v.Amount < 0 Then 'dr/cr
                    f.Write("1.00")
                Else
                    f.Write("-1.00")
                End If
                f.Write(",")

                ' Customer number priority is the line's own Customer, then the customer stored
                ' for the voucher number, then the cash customer from Setup.
                If v.Customer IsNot Nothing Then
                    f.Write(v.Customer.CustomerNo)
                ElseIf VoucherCustomer.ContainsKey(v.VoucherNo) Then
                    f.Write(VoucherCustomer(v.VoucherNo).CustomerNo)
                Else
                    f.Write(c.CustomerNo)
                End If

                f.Write(",") 'customer id

                If VoucherDueDate.ContainsKey(v.VoucherNo) Then 'invoice date 
                    f.Write(VoucherDueDate(v.VoucherNo).ToString("yyyyMMdd"))
                Else
                    f.Write(v.VoucherDate.ToString("yyyyMMdd"))
                End If

                f.Write(",") 'date

                If VoucherKid.ContainsKey(v.VoucherNo) Then
                    f.Write(VoucherKid(v.VoucherNo))
                End If

                f.Write(",") 'kid-refnr
                f.Write("0") 'tekstkode
                f.Write(",") 'tekst

                f.Write(",") 'FORDELINGSKODE

                ' Each of the three branches writes the same ten quoted fields: name, an empty
                ' field, mailing address, address2, zip, city, telephone, phone, email and
                ' contact.
                f.Write(",""") 'NAVN
                If v.Customer IsNot Nothing Then
                    f.Write(v.Customer.Name)
                    f.Write(""",""") 'ADR 2
                    f.Write(""",""") 'ADR 3
                    f.Write(v.Customer.MailingAddress)
                    f.Write(""",""") 'ADR 4
                    f.Write(v.Customer.MailingAddress2)
                    f.Write(""",""") 'ADR 5
                    f.Write(v.Customer.MailingZip)
                    f.Write(""",""") 'ADR 6
                    f.Write(v.Customer.MailingCity)
                    f.Write(""",""") 'TELEFON
                    f.Write(v.Customer.Telephone)
                    f.Write(""",""") 'TELEX
                    f.Write(v.Customer.Phone)
                    f.Write(""",""") 'E-POST
                    f.Write(v.Customer.Email)
                    f.Write(""",""") 'KONTAKT
                    f.Write(v.Customer.Contact)
                ElseIf VoucherCustomer.ContainsKey(v.VoucherNo) Then
                    f.Write(VoucherCustomer(v.VoucherNo).Name)
                    f.Write(""",""") 'ADR 2
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).MailingAddress)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).MailingAddress2)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).MailingZip)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).MailingCity)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).Telephone)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).Phone)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).Email)
                    f.Write(""",""")
                    f.Write(VoucherCustomer(v.VoucherNo).Contact)
                Else
                    f.Write(c.Name)
                    f.Write(""",""") 'ADR 2
                    f.Write(""",""")
                    f.Write(c.MailingAddress)
                    f.Write(""",""")
                    f.Write(c.MailingAddress2)
                    f.Write(""",""")
                    f.Write(c.MailingZip)
                    f.Write(""",""")
                    f.Write(c.MailingCity)
                    f.Write(""",""")
                    f.Write(c.Telephone)
                    f.Write(""",""")
                    f.Write(c.Phone)
                    f.Write(""",""")
                    f.Write(c.Email)
                    f.Write(""",""")
                    f.Write(c.Contact)
                End If

                f.Write(""",")

                If VoucherDueDate.ContainsKey(v.VoucherNo) Then
                    ' This is a whole-day difference, so a due date 30 days after the voucher date
                    ' writes 30, and a due date earlier than the voucher date writes a negative
                    ' number.
                    f.Write(DateDiff(DateInterval.Day, v.VoucherDate, VoucherDueDate(v.VoucherNo))) 'DAYS TAKING DIFFERENCE
                Else
                    f.Write(0)
                End If

                f.Write(",")

                ' Only ordinary vouchers with customer lines have a total; cash-journal lines and
                ' their copies write "0.00".
                If VoucherPaymentTransactionAmount.ContainsKey(v.VoucherNo) Then
                    f.Write(VoucherPaymentTransactionAmount(v.VoucherNo).ToString("0.00", formatProvider)) 'BRUTTOBELØP
                Else
                    f.Write("0.00")
                End If

                f.Write(",")

                ' Negative lines repeat their voucher number in the last field, while other lines
                ' leave it empty.
                If v.Amount < 0 Then
                    f.Write(v.VoucherNo) 'ERSTATTET BILAGSHENVISNING
                End If

                f.WriteLine()

            End If

        Next

        f.Close()

        Return FileName

    End Function


    ''' <summary>
    ''' Writes a fixed-width .txt file. Each kept voucher that has a Customer gets an "@" customer
    ''' record written just before its transaction record.
    ''' </summary>
    Private Shared Function FormulaToDisk(ByVal FileName As String, ByVal Vouchers As System.Collections.Generic.List(Of Voucher)) As String

        Dim Setup As New Setup

        Dim formatProvider As New System.Globalization.NumberFormatInfo()
        formatProvider.NumberDecimalDigits = 2
        formatProvider.NumberDecimalSeparator = "."
        formatProvider.NumberGroupSeparator = String.Empty
        formatProvider.NegativeSign = "-"
        formatProvider.NumberNegativePattern = 3

        FileName = Path.ChangeExtension(FileName, ".txt")
        Dim f As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        For Each v As Voucher In Vouchers

            If v.VatCode >= 0 AndAlso Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                If v.Customer IsNot Nothing Then

                    f.Write("@")
                    f.Write("06  ")  'DATASTRUKTUR
                    f.Write("KU")  'FORMATERINGSKOD
                    f.Write(Space(12)) 'REFERENSFÄLT
                    ' PadRight then Substring makes every text field exactly 40 characters,
                    ' truncating longer values. These Customer fields must not be Nothing.
                    f.Write(v.Customer.Name.PadRight(40).Substring(0, 40))
                    f.Write(v.Customer.MailingAddress.PadRight(40).Substring(0, 40))
                    f.Write(v.Customer.MailingAddress2.PadRight(40).Substring(0, 40))
                    ' Zip and city are joined with a space and share a single 40-character field.
                    f.Write((v.Customer.MailingZip & " " & v.Customer.MailingCity).PadRight(40).Substring(0, 40))
                    f.Write(v.Customer.MailingCountry.Name.PadRight(40).Substring(0, 40))
                    f.Write(Space(16)) 'V.ORG.NR/SFR-ID
                    f.Write(Space(16)) 'ORG.NR/SFR-ID
                    f.Write(Space(30)) 'MATCHNING
                    f.WriteLine(Space(35)) 'SÄLJARE

                End If


                ' The transaction record starts here and is written for every kept voucher,
                ' whether or not a customer record came before it.
                f.Write("06  ")  'DATASTRUKTUR

                f.Write("02")
                ' "00" only sets a minimum width, so a four-digit year is written with all four
                ' digits.
                f.Write(v.VoucherDate.Year.ToString("00"))

                If v.AccountType = AccountTypeEnum.Customer Then
                    If v.Amount < 0 Then
                        f.Write(Setup.VoucherTypeCreditNote.PadRight(2).Substring(0, 2))
                    Else
                        f.Write(Setup.VoucherTypeInvoice.PadRight(2).Substring(0, 2))
                    End If
                Else
                    f.Write(Setup.VoucherTypeGeneral.PadRight(2).Substring(0, 2))
                End If

                ' Voucher numbers are zero-padded to at least six digits, so 42 becomes "000042".
                f.Write(v.VoucherNo.ToString("000000"))
                f.Write(v.VoucherDate.ToString("yyMMdd"))

                If v.AccountType = AccountTypeEnum.Customer Then
                    f.Write(Space(12))
                Else
                    f.Write(v.Account.ToString.PadRight(12))
                End If

                f.Write(v.Department.ToString.PadRight(12).Substring(0, 12))
                f.Write(Space(12))
                f.Write(Space(12))
                f.Write(Space(12))
                f.Write(Space(12))
                f.Write(Space(12))


                ' Only account 3140 gets the literal "980" in this 12-character field; all other
                ' accounts leave it blank.
                If v.Account = 3140 Then
                    f.Write("980".PadRight(12))
                Else
                    f.Write(Space(12))
                End If

                f.Write(Space(12))

                ' Lines of type InvoicePaidCash get a blank VAT code. For other lines, a positive
                ' code uses ExternalVatCode without a fallback, so an empty external code writes
                ' two spaces.
                If v.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
                    f.Write(Space(2))
                Else
                    If v.VatCode > 0 Then
                        f.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadRight(2).Substring(0, 2))
                    ElseIf v.FreeVatCode <> String.Empty Then
                        f.Write(v.FreeVatCode.PadRight(2).Substring(0, 2))
                    Else
                        f.Write(Space(2))
                    End If
                End If


                ' With a currency, the 4-character code and CurrencyAmount are written; without
                ' one, four spaces and BrtoAmount are written. The second amount field further on
                ' is filled only when a currency exists.
                Dim Cur = GetCurrency(v.Currency)

                If Cur IsNot Nothing Then
                    f.Write(Cur.AccountingCurrencyCode.ToString.PadRight(4).Substring(0, 4))
                    ' Both format sections give 17 characters: 1234.5 becomes "00000000001234.50"
                    ' and -1234.5 becomes "0000000001234.50-". The negative section prints the
                    ' value without a leading sign.
                    f.Write(v.CurrencyAmount.ToString("00000000000000.00;0000000000000.00-", formatProvider))
                Else
                    f.Write(Space(4))
                    f.Write(v.BrtoAmount.ToString("00000000000000.00;0000000000000.00-", formatProvider))
                End If


                ' Three blank 17-character fields keep the following columns at fixed positions.
                f.Write(Space(17))

                f.Write(Space(17))

                f.Write(Space(17))

                f.Write("VI")

                f.Write(v.Description.PadRight(30).Substring(0, 30))


                ' After this literal, customer lines write "KU", the Account and the InvoiceNo,
                ' while other lines write 26 spaces, so both cases have the same width.
                f.Write("ALTALIO ")
                If v.AccountType = AccountTypeEnum.Customer Then
                    f.Write("KU")
                    f.Write(v.Account.ToString.PadRight(12).Substring(0, 12))

                    If v.InvoiceNo > 0 Then
                        f.Write(v.InvoiceNo.ToString.PadRight(12).Substring(0, 12))
                    Else
                        f.Write(Space(12))
                    End If

                Else
                    f.Write(Space(2))
                    f.Write(Space(12))
                    f.Write(Space(12))
                End If

                ' The due date uses the six-character yyMMdd form, or six spaces when there is
                ' none.
                If v.DueDate.HasValue Then
                    f.Write(v.DueDate.Value.ToString("yyMMdd"))
                Else
                    f.Write(Space(6))
                End If

                If Cur IsNot Nothing Then
                    ' Both sections give 16 characters: thirteen digits and two decimals, or
                    ' twelve digits, two decimals and a trailing minus.
                    f.Write(v.BrtoAmount.ToString("0000000000000.00;000000000000.00-", formatProvider))
                Else
                    f.Write(Space(16))
                End If

                f.Write(Space(2)) 'kredittid
                f.Write(Space(30)) 'fakturanr

                ' A Nothing KidCode and an empty one both produce 30 blanks.
                If v.KidCode IsNot Nothing Then
                    f.Write(v.KidCode.PadRight(30).Substring(0, 30)) 'kidcode
                Else
                    f.Write(Space(30)) 'kidcode
                End If


                ' These blank fields pad every record out to the same total length.
                f.Write(Space(2)) 'delkode
                f.Write(Space(6)) 'posnummer
                f.Write(Space(60)) 'reserveret
                f.Write(Space(16)) 'momsberamgt bruttobelop
                f.Write(Space(4)) 'avdelning
                f.Write(Space(4)) 'kalkylkod

                f.WriteLine()

            End If

        Next

        ' Close flushes the buffered records, and the returned path carries the .txt extension.
        f.Close()

        Return FileName

    End Function

End Class
