' Writes voucher lists to text import files for several accounting layouts, with one private
' shared function per layout; each takes a target file name and the vouchers and returns the path
' or paths it wrote. Every writer overwrites its file in code page 1252 and skips vouchers whose
' Amount rounds to zero at two decimals. Most also skip negative VatCode values; DuettToDisk does
' so only when postBusinessCode is set. Some layouts first write one customer record per distinct
' customer number and then the voucher records. VAT codes are looked up through PELLANOR.Cache(Of
' Vat).GetID, and its ExternalVatCode is used ahead of the internal number where one is set.
Imports PELLANOR
Imports RestSharp
Imports DRANEVEX.Economic

Partial Public Class ElectronicVouchers

  ''' <summary>
  ''' Writes a semicolon-separated file with K2 customer records first and then one K1 or H1 line
  ''' per voucher; the file name is used unchanged, with no extension forced.
  ''' </summary>
  Private Shared Function AxaptaToDisk(ByVal FileName As String, ByVal Vouchers As Generic.List(Of Voucher)) As String

    Dim s As New DRANEVEX.Setup

    ' Append is False, so an existing file of that name is replaced rather than extended.
    Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

    ' Fixed number format with "." as decimal separator and no grouping, so 1234.5 formatted with
    ' "0.00" becomes "1234.50" whatever the machine culture is.
    Dim nfi As New System.Globalization.NumberFormatInfo()
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = "."
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    ' Customer numbers already written, so a customer referenced by many vouchers gets a single K2
    ' line.
    Dim l As New Generic.List(Of Integer)
    For Each v As Voucher In Vouchers
      ' This pass ignores the VatCode and amount filters, so a customer is written even when all
      ' of its vouchers are dropped in the second pass.
      If v.Customer IsNot Nothing Then
        If Not l.Contains(v.Customer.CustomerNo) Then
          l.Add(v.Customer.CustomerNo)

          sw.Write("K2")
          sw.Write(";")
          sw.Write(v.Customer.CustomerNo)
          sw.Write(";")
          sw.Write(";")
          sw.Write(v.Customer.Name)
          sw.Write(";")
          ' The trailing numbers count field positions; empty separators keep the later fields at
          ' their fixed positions, up to field 35.
          sw.Write(";") '5
          sw.Write(v.Customer.MailingAddress)
          sw.Write(";")
          sw.Write(v.Customer.MailingAddress2)
          sw.Write(";")
          sw.Write(";")
          sw.Write(";") '10
          sw.Write(v.Customer.MailingZip)
          sw.Write(";")
          sw.Write(v.Customer.MailingCity)
          sw.Write(";")
          sw.Write(v.Customer.Telephone)
          sw.Write(";")
          sw.Write(v.Customer.Telefax) '15
          sw.Write(";")
          sw.Write(v.Customer.Phone)
          sw.Write(";")
          sw.Write(v.Customer.Email)
          sw.Write(";")
          sw.Write(";")
          sw.Write(";") '20
          sw.Write(";")
          sw.Write(";")
          sw.Write(";")
          sw.Write(";")
          sw.Write(";") '25
          sw.Write(";")
          sw.Write(v.Customer.CompanyNo)
          sw.Write(";")
          sw.Write(";")
          sw.Write(v.Customer.Contact)
          sw.Write(";") '30
          sw.Write(";")
          sw.Write(";")
          sw.Write(";")
          sw.Write(";") '34
          sw.Write(";") '35
          sw.WriteLine()
        End If
      End If
    Next

    For Each v As Voucher In Vouchers
      ' Vouchers with a negative VatCode produce no line in this layout.
      If (v.VatCode >= 0) Then
        ' Rounding away from zero decides the cut-off: 0.004 rounds to 0.00 and is skipped, while
        ' 0.005 rounds to 0.01 and is written.
        If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

          ' Customer-account vouchers are tagged K1, and all other account types are tagged H1.
          If v.AccountType = AccountTypeEnum.Customer Then
            sw.Write("K1")
          Else
            sw.Write("H1")
          End If
          sw.Write(";")
          sw.Write(v.Account)
          sw.Write(";")
          ' ToShortDateString follows the current culture, so the date text depends on the
          ' settings of the machine running the export; the same date fills two fields.
          sw.Write(v.VoucherDate.ToShortDateString)
          sw.Write(";")
          sw.Write(v.VoucherDate.ToShortDateString)
          sw.Write(";")
          sw.Write(v.VoucherNo)
          sw.Write(";")
          sw.Write(v.VoucherNo)
          sw.Write(";")
          ' With no due date the field stays empty, but its separator is still written so the
          ' column count does not change.
          If v.DueDate.HasValue Then
            sw.Write(v.DueDate.Value.ToShortDateString)
          End If
          sw.Write(";")
          sw.Write(v.Description)
          sw.Write(";")
          ' The gross amount uses the fixed format, e.g. -1500 becomes "-1500.00".
          sw.Write(v.BrtoAmount.ToString("0.00", nfi))
          sw.Write(";")
          If v.KidCode IsNot Nothing Then
            sw.Write(v.KidCode)
          End If
          sw.Write(";")
          ' A Department or Project of zero or less leaves its field empty instead of writing 0.
          If v.Department > 0 Then
            sw.Write(v.Department)
          End If
          sw.Write(";")
          sw.Write(";")
          If v.Project > 0 Then
            sw.Write(v.Project)
          End If
          sw.Write(";") '20
          sw.Write(";") '21
          sw.WriteLine()
        End If
      End If
    Next

    ' Closing flushes the buffered text; the file is incomplete on disk until this runs.
    sw.Close()

    Return FileName

  End Function

  ''' <summary>
  ''' Writes one tab-separated line per voucher; customer-account lines also carry the customer's
  ''' contact fields.
  ''' </summary>
  Private Shared Function ALTALIOToDisk(ByVal FileName As String, ByVal Vouchers As Generic.List(Of Voucher)) As String

    Dim s As New DRANEVEX.Setup

    ' ChangeExtension replaces the extension, so "exp.csv" becomes "exp.txt"; the caller gets this
    ' changed name back.
    FileName = System.IO.Path.ChangeExtension(FileName, ".txt")
    Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    For Each v As Voucher In Vouchers
      If (v.VatCode >= 0) Then
        If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
          ' The explicit yyyyMMdd pattern keeps the voucher date independent of culture.
          sw.Write(v.VoucherDate.ToString("yyyyMMdd"))
          sw.Write(ControlChars.Tab)
          sw.Write(v.VoucherNo)
          sw.Write(ControlChars.Tab)
          sw.Write(v.Debit)
          sw.Write(ControlChars.Tab)
          sw.Write(v.Credit)
          sw.Write(ControlChars.Tab)
          ' Invariant formatting gives "." as the decimal separator, e.g. 99.5 becomes "99.50".
          sw.Write(v.AccountingBrtoAmount.ToString("0.00", System.Globalization.NumberFormatInfo.InvariantInfo))
          sw.Write(ControlChars.Tab)
          ' For a positive VatCode the cached Vat's ExternalVatCode is preferred, falling back to
          ' the internal number. For VatCode 0 the voucher's FreeVatCode is written, or 0 if it is
          ' empty.
          If v.VatCode > 0 Then
            If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
              sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
            Else
              sw.Write(v.VatCode)
            End If
          Else
            If v.FreeVatCode <> String.Empty Then
              sw.Write(v.FreeVatCode)
            Else
              sw.Write(0)
            End If
          End If
          sw.Write(ControlChars.Tab)
          sw.Write(v.Department)
          sw.Write(ControlChars.Tab)
          sw.Write(v.Project)
          sw.Write(ControlChars.Tab)
          ' An InvoiceNo of zero leaves the column empty.
          If v.InvoiceNo > 0 Then
            sw.Write(v.InvoiceNo)
          End If
          sw.Write(ControlChars.Tab)
          If v.DueDate.HasValue Then
            ' DueDate.Value is written with default DateTime formatting, so it follows the current
            ' culture and includes the time part.
            sw.Write(v.DueDate.Value)
          End If
          sw.Write(ControlChars.Tab)
          sw.Write(v.KidCode)
          sw.Write(ControlChars.Tab)
          ' Non-customer lines end after the KID column, so lines of the two kinds differ in
          ' column count.
          If v.AccountType = AccountTypeEnum.Customer Then
            If v.Customer IsNot Nothing Then
              sw.Write(v.Customer.CustomerNo)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.Name)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.MailingAddress)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.MailingAddress2)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.MailingZip)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.MailingCity)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.MailingCountry)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.Telephone)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.Phone)
              sw.Write(ControlChars.Tab)
              sw.Write(v.Customer.Email)
            Else
              ' When a customer-account voucher has no Customer, nine tabs stand in for the
              ' separators between the ten customer fields, keeping later columns aligned.
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
              sw.Write(ControlChars.Tab)
            End If
          End If
          sw.WriteLine()
        End If
      End If
    Next

    sw.Close()

    Return FileName

  End Function

  ''' <summary>
  ''' Builds each voucher line as a list of text fields joined by MakeFields with ';'. A second line
  ''' is added for the VAT share when the voucher has a positive VatCode.
  ''' </summary>
  Private Shared Function AjourToDisk(ByVal FileName As String, ByVal Vouchers As Generic.List(Of Voucher)) As String

    Dim s As New DRANEVEX.Setup

    Dim nfi As New System.Globalization.NumberFormatInfo()
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = "."
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    FileName = System.IO.Path.ChangeExtension(FileName, ".txt")
    Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    For Each v As Voucher In Vouchers
      If (v.VatCode >= 0) Then
        If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
          ' The list is rebuilt per voucher. Index 3 is the voucher type, indexes 4 to 8 hold the
          ' account and amount block, 9 is empty, 10 to 13 hold the customer, 14 to 16 the payment
          ' data, and 17 and 18 hold department and project.
          Dim l As New Generic.List(Of String)

          l.Add("AJOURPC") 'Sjekketittel, bare AJOURPC

          l.Add(v.VoucherNo)

          l.Add(v.VoucherDate.ToString("yyyyMMdd"))

          ' Customer vouchers take their type from Setup according to sign: a negative Amount uses
          ' VoucherTypeCreditNote and any other uses VoucherTypeInvoice.
          If v.AccountType = AccountTypeEnum.Customer Then
            'Salgsbilag
            If v.Amount < 0 Then
              'Kreditnota
              l.Add(s.VoucherTypeCreditNote)
            Else
              'Faktura
              l.Add(s.VoucherTypeInvoice)
            End If
            ' The integer is converted to the text "1510" on adding; here the voucher's own
            ' Account goes to index 8, while other vouchers put it at index 4.
            l.Add(1510)
            l.Add(String.Empty)
            l.Add(String.Empty)
            l.Add(v.Amount.ToString(nfi))
            l.Add(v.Account)
          Else
            'Kassebilag eller kasseoppgjør som er en del av kassebilaget.
            l.Add(s.VoucherTypeGeneral)
            l.Add(v.Account)
            ' Same VAT choice as the other layouts, followed by the rate from the cache formatted
            ' with nfi; without a positive VatCode the rate is "0".
            If v.VatCode > 0 Then
              If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                l.Add(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
              Else
                l.Add(v.VatCode)
              End If
              l.Add(PELLANOR.Cache(Of Vat).GetID(v.VatCode).Percentage.ToString(nfi))
            Else
              If v.FreeVatCode <> String.Empty Then
                l.Add(v.FreeVatCode)
              Else
                l.Add(0)
              End If
              l.Add((0).ToString(nfi))
            End If
            l.Add(v.Amount.ToString(nfi))
            l.Add(String.Empty)
          End If

          ' Index 9 is always empty in both branches.
          l.Add(String.Empty)

          If v.Customer IsNot Nothing Then
            l.Add(v.Customer.Name)
            l.Add(v.Customer.MailingAddress)
            l.Add(v.Customer.MailingZip)
            l.Add(v.Customer.MailingCity)
          Else
            l.Add(String.Empty)
            l.Add(String.Empty)
            l.Add(String.Empty)
            l.Add(String.Empty)
          End If

          ' Payment fields are filled only when a due date exists; the voucher number is repeated
          ' as the first of them.
          If v.DueDate.HasValue Then
            l.Add(v.VoucherNo)
            l.Add(v.KidCode)
            l.Add(v.DueDate.Value.ToString("yyyyMMdd"))
          Else
            l.Add(String.Empty)
            l.Add(String.Empty)
            l.Add(String.Empty)
          End If

          If v.Department > 0 Then
            l.Add(v.Department)
          Else
            l.Add(String.Empty)
          End If

          If v.Project > 0 Then
            l.Add(v.Project)
          Else
            l.Add(String.Empty)
          End If

          sw.WriteLine(MakeFields(l, ";"c))

          ' Reuses the same list for the VAT line: index 4 becomes the Vat's AccountSale, 5 and 6
          ' are cleared, and 7 holds BrtoAmount minus Amount (e.g. 125 - 100 = 25). All other
          ' fields are copied from the main line. The difference is converted to text implicitly,
          ' not through nfi.
          If v.VatCode > 0 Then
            l(4) = PELLANOR.Cache(Of Vat).GetID(v.VatCode).AccountSale
            l(5) = String.Empty
            l(6) = String.Empty
            l(7) = v.BrtoAmount - v.Amount
            sw.WriteLine(MakeFields(l, ";"c))
          End If
        End If
      End If
    Next

    sw.Close()

    Return FileName

  End Function

  ''' <summary>
  ''' Writes fixed-width records: type "8" for each distinct customer, then type "7" for each
  ''' voucher. Columns are sized by padding and cutting every value to an exact width.
  ''' </summary>
  Private Shared Function InfoEasyToDisk(ByVal FileName As String, ByVal Vouchers As Generic.List(Of Voucher)) As String

    Dim s As New DRANEVEX.Setup

    ' The output name is built in the same directory from "DKT001", the third and fourth
    ' characters of the given name, and ".txt", e.g. "AB1234.dat" gives "DKT00112.txt". The given
    ' file name must have at least four characters.
    FileName = IO.Path.GetDirectoryName(FileName) & "\DKT001" & IO.Path.GetFileName(FileName).Substring(2, 2) & ".txt"
    Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

    Dim nfi As New System.Globalization.NumberFormatInfo()
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = "."
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    Dim l As New Generic.List(Of Integer)
    For Each v As Voucher In Vouchers
      If v.Customer IsNot Nothing Then
        If Not l.Contains(v.Customer.CustomerNo) Then
          l.Add(v.Customer.CustomerNo)

          sw.Write("8")
          sw.Write(" ")
          ' Pad-then-Substring forces an exact width: customer 42 becomes "    42", and longer
          ' values keep only their first characters.
          sw.Write(v.Customer.CustomerNo.ToString.PadLeft(6).Substring(0, 6))
          ' The name appears twice, cut to 15 and then to 30 characters. Unlike Left, PadRight
          ' needs these customer properties to be non-null.
          sw.Write(v.Customer.Name.PadRight(15).Substring(0, 15))
          sw.Write(v.Customer.Name.PadRight(30).Substring(0, 30))
          sw.Write(v.Customer.Contact.PadRight(30).Substring(0, 30))
          sw.Write(v.Customer.MailingAddress.PadRight(30).Substring(0, 30))
          sw.Write(v.Customer.MailingAddress2.PadRight(30).Substring(0, 30))
          sw.Write(v.Customer.MailingZip.PadRight(6).Substring(0, 6))
          sw.Write(v.Customer.MailingCity.PadRight(23).Substring(0, 23))
          sw.Write(v.Customer.MailingCountry.Name.PadRight(23).Substring(0, 23))
          sw.Write(v.Customer.Telephone.PadRight(13).Substring(0, 13))
          sw.Write(v.Customer.Phone.PadRight(13).Substring(0, 13))
          sw.Write(v.Customer.Telefax.PadRight(13).Substring(0, 13))
          sw.Write(Space(13))
          sw.Write(v.Customer.Email.PadRight(50).Substring(0, 50))
          sw.Write(Space(4))
          sw.Write(Space(45))
          sw.Write(v.Customer.CompanyNo.PadRight(18).Substring(0, 18))
          sw.Write(Space(6))
          ' Literal constants fill fixed positions of the record unchanged.
          sw.Write("1")
          sw.Write(Space(13))
          sw.Write(v.Customer.Contact.PadRight(35).Substring(0, 35))
          sw.Write("0")
          sw.Write("  ")
          sw.Write("N")
          sw.Write("       0")
          sw.Write("   0")
          sw.Write("12")
          sw.Write("NOK  ")
          sw.Write("0")
          sw.Write("J")
          sw.Write("bb.00")
          sw.Write(" ")
          sw.Write("0")
          sw.Write(" 0")
          sw.Write("bb.00")
          sw.Write("     0")
          sw.Write(Space(25))
          sw.WriteLine()
        End If
      End If
    Next

    For Each v As Voucher In Vouchers
      If (v.VatCode >= 0) Then
        If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

          'header del (fixed)
          sw.Write(7) 'record identifier = 7
          sw.Write("    0") 'foretaksnummer = nothing

          ' Four-digit year and two-digit month come before the voucher number, which is
          ' zero-padded to nine digits and written twice, e.g. 1234 becomes "000001234".
          sw.Write(v.VoucherDate.Year.ToString("0000"))
          sw.Write(v.VoucherDate.Month.ToString("00"))
          sw.Write(v.VoucherNo.ToString.PadLeft(9, "0"))
          sw.Write(v.VoucherNo.ToString.PadLeft(9, "0"))
          sw.Write(v.VoucherDate.ToString("yyyyMMdd")) 'localDate
          If v.DueDate.HasValue Then
            sw.Write(v.DueDate.Value.ToString("yyyyMMdd"))
          Else
            ' The placeholder is eight characters, the same width as a yyyyMMdd date, so later
            ' columns stay in place.
            sw.Write("       0")
          End If

          ' The two-character voucher type comes from Setup, left-padded with "0" and cut to two
          ' characters ("5" becomes "05", "123" becomes "12"). Fixed defaults are used when the
          ' setting is empty.
          If v.AccountType = AccountTypeEnum.Customer Then
            If v.Amount < 0 Then
              If s.VoucherTypeCreditNote <> String.Empty Then
                sw.Write(s.VoucherTypeCreditNote.PadLeft(2, "0").Substring(0, 2))
              Else
                sw.Write("03")
              End If

            Else
              If s.VoucherTypeInvoice <> String.Empty Then
                sw.Write(s.VoucherTypeInvoice.PadLeft(2, "0").Substring(0, 2))
              Else
                sw.Write("04")
              End If
            End If
          Else
            If s.VoucherTypeGeneral <> String.Empty Then
              sw.Write(s.VoucherTypeGeneral.PadLeft(2, "0").Substring(0, 2))
            Else
              sw.Write("03")
            End If
          End If

          ' The VAT column is one character: the first character of FreeVatCode or of
          ' ExternalVatCode, or a fixed default. Negative codes were excluded above.
          If v.VatCode = 0 Then
            If v.FreeVatCode <> String.Empty Then
              sw.Write(v.FreeVatCode.Substring(0, 1))
            Else
              sw.Write("0")
            End If

          Else
            If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
              sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadLeft(1, "0").Substring(0, 1))
            Else
              sw.Write("3")
            End If
          End If

          If v.AccountType = AccountTypeEnum.Customer Then
            sw.Write("R")
          Else
            sw.Write("H")
          End If
          ' Account and department are right-aligned but not cut, so values longer than the width
          ' widen the record.
          sw.Write(v.Account.ToString.PadLeft(6, " "))
          sw.Write(v.Department.ToString("0").PadLeft(3))
          sw.Write("     0")
          sw.Write("     0")
          sw.Write("     0")
          sw.Write(Space(14))
          sw.Write(Space(2))
          sw.Write(" ")
          sw.Write(Space(6))
          ' The gross amount is right-aligned to 14 characters and written twice, e.g. 1250.5
          ' becomes "       1250.50".
          sw.Write(v.BrtoAmount.ToString("0.00", nfi).PadLeft(14))
          sw.Write("NOK  ")
          sw.Write(" 100.000")
          sw.Write(v.BrtoAmount.ToString("0.00", nfi).PadLeft(14))
          sw.Write(v.Description.PadRight(12).Substring(0, 12))
          ' The string "6" is converted to the integer width 6.
          sw.Write(v.Project.ToString.PadLeft("6"))
          sw.Write("     0")
          sw.Write("        0")
          sw.Write("bbbbbb.00")
          sw.Write("     0")
          sw.Write("  0")
          sw.Write("bbbb.00")
          sw.Write(" 0")
          sw.Write(Space(14))
          If v.KidCode IsNot Nothing Then
            ' The KID is padded to at least 32 characters; Substring(0) keeps the whole string.
            sw.Write(v.KidCode.PadRight(32).Substring(0))
          Else
            sw.Write(Space(32))
          End If

          sw.WriteLine()

        End If
      End If
    Next

    sw.Close()

    Return FileName

  End Function

  ''' <summary>
  ''' Writes three files next to each other: voucher lines, receivable lines for customer vouchers,
  ''' and a customer file. It returns their paths. postBusinessCode changes the account format, the
  ''' VAT column scheme, which amount is written, and whether negative VatCode vouchers are skipped.
  ''' </summary>
  Private Shared Function DuettToDisk(ByVal FileName As String, ByVal Vouchers As Generic.List(Of Voucher), ByVal postBusinessCode As Boolean) As Generic.List(Of String)
    Dim s As New DRANEVEX.Setup

    ' ChangeExtension adds a period before a suffix that lacks one, so "C:\x\exp.dat" becomes
    ' "C:\x\exp.-VB_RESK.txt".
    Dim resFileName As String = System.IO.Path.ChangeExtension(FileName, "-VB_RESK.txt")
    Dim oPostFileName As String = System.IO.Path.ChangeExtension(FileName, "-VB_KUNDE.txt")
    FileName = System.IO.Path.ChangeExtension(FileName, "-VB_BILAG.txt")
    Dim sw As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    Dim sr As New System.IO.StreamWriter(resFileName, False, System.Text.Encoding.GetEncoding(1252))
    Dim so As New System.IO.StreamWriter(oPostFileName, False, System.Text.Encoding.GetEncoding(1252))

    Dim customerList As New List(Of Integer)

    ' Comma decimal separator with no grouping; the "n" format then gives e.g. "1234,50" and
    ' "-10,00".
    Dim nfi As New System.Globalization.NumberFormatInfo()
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = ","
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    For Each v As Voucher In Vouchers
      If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
        ' The VatCode filter applies only with postBusinessCode; without it, VatCode -1 vouchers
        ' are kept and get special codes below.
        If (Not postBusinessCode OrElse v.VatCode >= 0) Then

          If v.Customer IsNot Nothing Then
            If Not customerList.Contains(v.Customer.CustomerNo) Then
              customerList.Add(v.Customer.CustomerNo)

              ' Left cuts each value and PadRight fills it to the width. Left returns an empty
              ' string for Nothing, so missing text still keeps columns aligned.
              so.Write(v.Customer.CustomerNo.ToString().PadRight(8))
              so.Write(Left(v.Customer.Name, 25).PadRight(25))
              so.Write(Left(v.Customer.MailingAddress, 25).PadRight(25))
              so.Write(Left(v.Customer.MailingAddress2, 25).PadRight(25))

              so.Write(Left(v.Customer.MailingZip, 4).PadRight(4))
              so.Write(Space(11)) '5
              so.Write(Space(11))
              so.Write(Left(v.Customer.Telephone, 20).PadRight(20))
              ' The payment term takes one character for months and three for days.
              so.Write(Left(v.Customer.PaymentTerm.Months.ToString(), 1))
              so.Write(Left(v.Customer.PaymentTerm.Days.ToString().PadRight(3), 3))
              so.Write(" ") '11
              so.Write(" ") '12
              so.Write(Left(v.Customer.MailingCountry.Name.PadRight(25), 25))
              so.WriteLine()
            End If
          End If

          ' PadRight then Right keeps six characters: "123" becomes "123   ", and "1234567" keeps
          ' its last six, "234567".
          sw.Write(Right(v.VoucherNo.ToString.PadRight(6), 6))
          If v.AccountType = AccountTypeEnum.Customer Then
            If postBusinessCode Then
              ' Customer vouchers write a fixed nine-character account field here and also get a
              ' line in the receivable file.
              sw.Write("1500.1199")
            Else
              sw.Write("1500  199")
            End If
            sr.Write(Right(v.VoucherNo.ToString.PadRight(6), 6))
            sr.Write(Left(v.Account.ToString.PadRight(8), 8))
            ' K marks a negative amount and O any other.
            If v.Amount < 0 Then
              sr.Write("K")
            Else
              sr.Write("O")
            End If
            sr.Write(v.VoucherDate.ToString("dd.MM.yy"))
            If v.DueDate.HasValue Then
              sr.Write(v.DueDate.Value.ToString("dd.MM.yy"))
            Else
              sr.Write("        ")
            End If
            sr.Write(v.BrtoAmount.ToString("n", nfi).PadLeft(12))
            If v.KidCode IsNot Nothing Then
              sr.Write(Left(v.KidCode.PadRight(25), 25))
            Else
              sr.Write(Space(25))
            End If

            If v.Customer IsNot Nothing Then
              sr.Write(Left(v.Customer.Name.PadRight(25), 25))
            Else
              sr.Write(Space(25))
            End If
            sr.Write(Space(6))

            sr.Write(Space(12))
            sr.WriteLine()

          Else
            If postBusinessCode Then
              ' With postBusinessCode, five or more digits give the first four digits, a dot and
              ' the last digit (30001 becomes "3000.1"). Shorter accounts get ".1" appended and
              ' are padded to six (300 becomes "300.1 ").
              If v.Account > 9999 Then
                sw.Write(Left(v.Account.ToString, 4) & "." & Right(v.Account.ToString, 1))
              Else
                sw.Write(Left((v.Account.ToString & ".1").PadRight(6), 6))
              End If
            Else
              sw.Write(Left(v.Account.ToString.PadRight(6), 6))
            End If

            ' The three-character code is chosen in order: VatCode -1 first, then cash-journal
            ' origin, then the sign of Amount.
            If v.VatCode = -1 Then
              sw.Write("197")
            ElseIf v.VoucherOrigin = VoucherOriginEnum.CashJournal Then
              sw.Write("122")
            Else
              If v.Amount < 0 Then
                sw.Write("123")
              Else
                sw.Write("124")
              End If
            End If

          End If

          ' Department and project are blank when zero or when VatCode is -1.
          If v.Department = 0 OrElse v.VatCode = -1 Then
            sw.Write("   ")
          Else
            sw.Write(Left(v.Department.ToString.PadRight(3), 3))
          End If
          If v.Project = 0 OrElse v.VatCode = -1 Then
            sw.Write("     ")
          Else
            sw.Write(Left(v.Project.ToString.PadRight(5), 5))
          End If
          ' Customer and CashBankOther lines leave the two-character VAT column blank.
          If (v.AccountType = AccountTypeEnum.Customer Or v.AccountType = AccountTypeEnum.CashBankOther) Then
            sw.Write("  ")
          Else
            ' Without an ExternalVatCode the code comes from the rate, e.g. 25 gives "3 " or "23",
            ' 15 gives "6 " or "26", and 12 gives "8 " or "28", depending on postBusinessCode.
            If v.VatCode > 0 Then
              If postBusinessCode Then
                If String.IsNullOrWhiteSpace(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode) Then
                  If PELLANOR.Cache(Of Vat).GetID(v.VatCode).Percentage > 20 Then
                    sw.Write("3 ")
                  ElseIf PELLANOR.Cache(Of Vat).GetID(v.VatCode).Percentage >= 15 Then
                    sw.Write("6 ")
                  Else
                    sw.Write("8 ")
                  End If
                Else
                  sw.Write(Left(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadRight(2), 2))
                End If
              Else
                If String.IsNullOrWhiteSpace(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode) Then
                  If PELLANOR.Cache(Of Vat).GetID(v.VatCode).Percentage > 20 Then
                    sw.Write("23")
                  ElseIf PELLANOR.Cache(Of Vat).GetID(v.VatCode).Percentage >= 15 Then
                    sw.Write("26")
                  Else
                    sw.Write("28")
                  End If
                Else
                  sw.Write(Left(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadRight(2), 2))
                End If
              End If
            ElseIf v.VatCode = 0 Then
              ' With VatCode 0, FreeVatCode fills two characters; if it is empty, accounts below
              ' 3000 get "10" and the rest "4 ".
              If v.FreeVatCode <> String.Empty Then
                sw.Write(v.FreeVatCode.PadRight(2).Substring(0, 2))
              Else
                If v.Account < 3000 Then
                  sw.Write("10")
                Else
                  sw.Write("4 ")
                End If
              End If
            Else
              sw.Write("  ")
            End If
          End If

          sw.Write(v.VoucherDate.ToString("dd.MM.yy"))

          ' postBusinessCode writes the gross BrtoAmount; otherwise the net Amount is written.
          If postBusinessCode Then
            sw.Write(v.BrtoAmount.ToString("n", nfi).PadLeft(12))
          Else
            sw.Write(v.Amount.ToString("n", nfi).PadLeft(12))
          End If


          sw.WriteLine()
        End If
      End If
    Next

    ' All three writers are closed before the names are returned, so every file is flushed.
    sw.Close()
    so.Close()
    sr.Close()

    Dim FileNames As New List(Of String)
    ' The customer file is always created but is listed only if at least one customer was written.
    ' The order is customer file, voucher file, receivable file.
    If customerList.Count > 0 Then
      FileNames.Add(oPostFileName)
    End If
    FileNames.Add(FileName)
    FileNames.Add(resFileName)

    Return FileNames
  End Function

End Class
