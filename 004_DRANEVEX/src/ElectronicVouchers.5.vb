' Exports a list of vouchers to a semicolon-separated CSV file in one of two layouts and returns
' the path of the file written. ProcountorToDisk sorts the vouchers and writes order rows, journal
' header rows and line-item rows. It calls MakeProcountorDimension after each line item to add
' project, department and object rows. Cash-sale customer rows are held back in a list and written
' at the end, and those vouchers are re-pointed to account 1598 so they also post as ordinary
' journal lines. PowerOfficeGoToDisk writes one fixed-column row per voucher under a "[Vouchers]"
' section header. Both layouts use comma decimals and windows-1252 text.
Imports System.Net.Mail
Imports PELLANOR
Imports JSWC.Tools
Imports RestSharp
Imports Verifone.Vim.Enum

Partial Public Class ElectronicVouchers

  ''' <summary>
  ''' Writes the Procountor layout and returns the final path. Invoice-journal vouchers become "M"
  ''' order rows (customer lines) or item rows; every other origin becomes "N" header rows plus item
  ''' rows. Vouchers in the caller's list are sorted in place, and cash-sale customer vouchers have
  ''' their Account and AccountType changed.
  ''' </summary>
  Private Shared Function ProcountorToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

    Dim Setup As New Setup
    ' Whatever extension the caller passed is replaced, so "export.txt" is written as
    ' "export.csv"; this changed path is the one returned.
    FileName = System.IO.Path.ChangeExtension(FileName, ".csv")
    ' The second argument False overwrites an existing file instead of appending. Code page 1252
    ' keeps Norwegian letters as single bytes.
    Dim fileWriter As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    ' Rows collected for cash-sale customer vouchers, written after all other rows so they do not
    ' break up the journal blocks.
    Dim extraVouchers As New List(Of String)()

    ' Sorting uses Voucher's own comparison. The header check further down starts a new "N" block
    ' only when VoucherNo changes, so only lines of one voucher number that end up next to each
    ' other share a header.
    Vouchers.Sort()
    ' Starts at 0, so the first journal-path voucher always gets a header unless its VoucherNo is
    ' 0.
    Dim lastVoucher As Integer
    Dim csvLine As List(Of String)

    ' With "n" formatting this gives two decimals, a comma separator and no thousands grouping:
    ' 1234.5 is written "1234,50" and -1234.5 is written "-1234,50".
    Dim nfi As New System.Globalization.NumberFormatInfo
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = ","
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    For Each Voucher As Voucher In Vouchers
      ' Zero is tested on Amount rounded to two decimals, although the rows write BrtoAmount. For
      ' example, 0.004 rounds to 0.00 and the line is dropped, while 0.005 rounds away from zero
      ' to 0.01 and is kept.
      If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
        Continue For
      End If
      ' Invoice-journal vouchers are fully handled in the first case and leave through Continue
      ' For. All other origins take the journal path in Case Else.
      Select Case Voucher.VoucherOrigin
        Case VoucherOriginEnum.InvoiceJournal
          ' The customer line of an invoice journal becomes the order ("M") row. The other lines
          ' of the same voucher become item rows beneath it, in sorted order.
          If Voucher.AccountType = AccountTypeEnum.Customer Then

            csvLine = New List(Of String)
            csvLine.Add("M")  'Order Type
            csvLine.Add(String.Empty) 'Unique reference ID for the order. Required for deleting or updating orders.
            ' A Nothing KidCode is written as an empty field rather than passed on as Nothing.
            csvLine.Add(If(Voucher.KidCode, String.Empty)) 'The customer's order reference number. If left blank this value will be taken from your system settings.
            csvLine.Add(String.Empty) 'The customer's internal order reference number.
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            ' Customer fields are filled only for a loaded customer with a positive ID; otherwise
            ' the column is left empty so the column count stays the same.
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              csvLine.Add(Voucher.Customer.Name) 'The customer's name.
            Else
              csvLine.Add(String.Empty)
            End If
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty) 'The ID of the customer who made the order. Required for updates.
            csvLine.Add("t") 'Needs to be 't' if the customer is a corporate customer.
            ' The flag is "f" for a negative gross amount and "t" for zero or positive. The Case
            ' Else order row leaves this column empty.
            If Voucher.BrtoAmount < 0 Then
              csvLine.Add("f")
            Else
              csvLine.Add("t")
            End If
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy")) 'Date of the order. Must be of type Date.
            csvLine.Add(String.Empty) 'Shipping date.
            If Voucher.DueDate.HasValue Then
              csvLine.Add(Voucher.DueDate.Value.ToString("dd.MM.yyyy")) 'Payment due date. Must be of type Date.
            Else
              csvLine.Add(String.Empty)
            End If
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              ' Address parts are joined with backslashes inside one field. Backslashes inside the
              ' parts are changed to slashes first, so a part cannot add an extra separator. "NO"
              ' is the fallback passed with the country's Alpha2 code.
              csvLine.Add($"{Voucher.Customer.MailingAddress.Replace("\", "/")}\{Voucher.Customer.MailingZip.Replace("\", "/")}\{Voucher.Customer.MailingCity.Replace("\", "/")}\{PELLANOR.ObjectBase.IsNullOrEmpty(Voucher.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") 'Billing address line 1.
            Else
              csvLine.Add(String.Empty)
            End If
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              csvLine.Add($"{Voucher.Customer.Name.Replace("\", "/")}\{Voucher.Customer.MailingAddress.Replace("\", "/")}\{Voucher.Customer.MailingZip.Replace("\", "/")}\{Voucher.Customer.MailingCity.Replace("\", "/")}\{PELLANOR.ObjectBase.IsNullOrEmpty(Voucher.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") 'Shipping address line 1.
            Else
              csvLine.Add(String.Empty)
            End If
            csvLine.Add(String.Empty) 'Shipping address line 2.
            csvLine.Add(String.Empty) 'Shipping city
            ' The voucher number and description are joined by " / ", so slashes in the
            ' description are turned into backslashes. VoucherNo 1042 with "Coffee/tea" gives
            ' "1042 / Coffee\tea".
            csvLine.Add(CType(Voucher.VoucherNo, String) & " / " & Voucher.Description.Replace("/", "\")) 'Description of the shipping.
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              ' The invoice e-mail address wins when it is set; otherwise the general e-mail
              ' address is used.
              If String.IsNullOrEmpty(Voucher.Customer.InvoiceEmail) Then  'HFSE137
                csvLine.Add(Voucher.Customer.Email)
              Else
                csvLine.Add(Voucher.Customer.InvoiceEmail)
              End If
            Else
              csvLine.Add(String.Empty)  'The customer's e-mail address. Used to send follow-up e-mails.
            End If
            csvLine.Add(String.Empty) 'The customer's phone number.
            csvLine.Add(String.Empty)
            ' The customer's gross amount is written with its own sign, using the comma format
            ' above.
            csvLine.Add(Voucher.BrtoAmount.ToString("n", nfi)) 'The shipping cost of the order.
            csvLine.Add(String.Empty) 'The shipping VAT percentage for the order.
            csvLine.Add("6")
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.Account)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.VoucherNo)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            If Voucher.AccountType = AccountTypeEnum.Sales AndAlso Voucher.Account >= 3000 Then
              csvLine.Add("S")
              csvLine.Add(If(Voucher.VatCode = 0, "vat_34", "vat_1"))
            Else
              csvLine.Add(String.Empty)
              csvLine.Add(String.Empty)
            End If


            fileWriter.WriteLine(MakeCsv(csvLine, ";"c))
          Else
            ' An item row under the current order. Its amount is negated, so a sales line with
            ' BrtoAmount -125 is written "125,00", in the same sign sense as the order's customer
            ' amount.
            csvLine = New List(Of String)
            csvLine.Add(String.Empty) 'Commodity Code
            csvLine.Add(CType(Voucher.VoucherNo, String) & " / " & Voucher.Description.Replace("/", "\")) 'Line item description.
            csvLine.Add(String.Empty) 'Unique reference ID for the order. Required for deleting or updating orders.
            csvLine.Add(String.Empty) 'The customer's order reference number. If left blank this value will be taken from your system settings.
            csvLine.Add(String.Empty) 'The customer's internal order reference number.
            csvLine.Add(Decimal.Negate(Voucher.BrtoAmount).ToString("n", nfi)) 'The line item price multiplied by the quantity.
            csvLine.Add(String.Empty) 'The cost of one single line item.
            ' VAT code 0 is written as "0" without a lookup. Any other code looks up the Vat
            ' record and writes its Percentage with no decimals, so a fractional rate is rounded
            ' to a whole number.
            If Voucher.VatCode = 0 Then
              csvLine.Add("0") 'The VAT percentage for this line. See also Vat Codes.
            Else
              csvLine.Add(Cache(Of Vat).GetID(Voucher.VatCode).Percentage.ToString("0")) 'The VAT percentage for this line. See also Vat Codes.
            End If
            csvLine.Add(String.Empty) 'The unit of measurement for this line - e.g. pieces, gallons, kilos, boxes, etc.
            csvLine.Add(String.Empty) 'The price you pay for the item.
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.Account)
            csvLine.Add(String.Empty)
            If Voucher.AccountType = AccountTypeEnum.Sales AndAlso Voucher.Account >= 3000 Then
              csvLine.Add("S")
              csvLine.Add(If(Voucher.VatCode = 0, "vat_34", "vat_1"))
            Else
              csvLine.Add(String.Empty)
              csvLine.Add(String.Empty)
            End If

            fileWriter.WriteLine(MakeCsv(csvLine, ";"c))
            ' Dimension rows follow their item row directly. MakeProcountorDimension returns an
            ' empty array when the voucher has no project, department or object.
            Dim extraLines = MakeProcountorDimension(Voucher)
            For Each extraLine In extraLines
              fileWriter.WriteLine(extraLine)
            Next
          End If
          ' Keeps invoice-journal vouchers out of the "N" header and journal-line code below.
          Continue For

        Case Else
          ' Customer lines from other origins, except InvoicePaidCash ones, produce an extra order
          ' row and item row. These go to extraVouchers, and the voucher is then re-posted below
          ' as a cash-sale line.
          If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Voucher.VoucherType <> VoucherTypeEnum.InvoicePaidCash Then  'HFSE425
            csvLine = New List(Of String)
            csvLine.Add("M")  'Order Type
            csvLine.Add(String.Empty) 'Unique reference ID for the order. Required for deleting or updating orders.
            csvLine.Add(If(Voucher.KidCode, String.Empty)) 'The customer's order reference number. If left blank this value will be taken from your system settings.
            csvLine.Add(String.Empty) 'The customer's internal order reference number.
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              csvLine.Add(Voucher.Customer.Name) 'The customer's name.
            Else
              csvLine.Add(String.Empty)
            End If
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty) 'The ID of the customer who made the order. Required for updates.
            csvLine.Add("t") 'Needs to be 't' if the customer is a corporate customer.
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy")) 'Date of the order. Must be of type Date.
            csvLine.Add(String.Empty) 'Shipping date.
            If Voucher.DueDate.HasValue Then
              csvLine.Add(Voucher.DueDate.Value.ToString("dd.MM.yyyy")) 'Payment due date. Must be of type Date.
            Else
              csvLine.Add(String.Empty)
            End If
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              csvLine.Add($"{Voucher.Customer.MailingAddress.Replace("\", "/")}\{Voucher.Customer.MailingZip.Replace("\", "/")}\{Voucher.Customer.MailingCity.Replace("\", "/")}\{PELLANOR.ObjectBase.IsNullOrEmpty(Voucher.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") 'Billing address line 1.
            Else
              csvLine.Add(String.Empty)
            End If
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              csvLine.Add($"{Voucher.Customer.Name.Replace("\", "/")}\{Voucher.Customer.MailingAddress.Replace("\", "/")}\{Voucher.Customer.MailingZip.Replace("\", "/")}\{Voucher.Customer.MailingCity.Replace("\", "/")}\{PELLANOR.ObjectBase.IsNullOrEmpty(Voucher.Customer.MailingCountry.Alpha2, "NO").Replace("\", "/")}") 'Shipping address line 1.
            Else
              csvLine.Add(String.Empty)
            End If
            csvLine.Add(String.Empty) 'Shipping address line 2.
            csvLine.Add(String.Empty) 'Shipping city
            csvLine.Add(CType(Voucher.VoucherNo, String) & " / " & Voucher.Description.Replace("/", "\")) 'Description of the shipping.
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 Then
              If String.IsNullOrEmpty(Voucher.Customer.InvoiceEmail) Then  'HFSE137
                csvLine.Add(Voucher.Customer.Email)
              Else
                csvLine.Add(Voucher.Customer.InvoiceEmail)
              End If
            Else
              csvLine.Add(String.Empty)  'The customer's e-mail address. Used to send follow-up e-mails.
            End If
            csvLine.Add(String.Empty) 'The customer's phone number.
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.BrtoAmount.ToString("n", nfi)) 'The shipping cost of the order.
            ' Unlike the invoice-journal order row, this row fills the shipping VAT column with
            ' "0".
            csvLine.Add("0") 'The shipping VAT percentage for the order.
            csvLine.Add("6")
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.Account)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(Voucher.VoucherNo)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            If Voucher.AccountType = AccountTypeEnum.Sales AndAlso Voucher.Account >= 3000 Then
              csvLine.Add("S")
              csvLine.Add(If(Voucher.VatCode = 0, "vat_34", "vat_1"))
            Else
              csvLine.Add(String.Empty)
              csvLine.Add(String.Empty)
            End If

            ' Held back and written only after the loop, so it ends up after every journal block
            ' in the file.
            extraVouchers.Add(MakeCsv(csvLine, ";"c))

            csvLine = New List(Of String)
            csvLine.Add(String.Empty) 'Commodity Code
            csvLine.Add(CType(Voucher.VoucherNo, String) & " / " & Voucher.Description.Replace("/", "\")) 'Line item description.
            csvLine.Add(String.Empty) 'Unique reference ID for the order. Required for deleting or updating orders.
            csvLine.Add(String.Empty) 'The customer's order reference number. If left blank this value will be taken from your system settings.
            csvLine.Add(String.Empty) 'The customer's internal order reference number.
            ' Not negated, unlike the invoice-journal item row, so it carries the same sign as the
            ' order row above it.
            csvLine.Add(Voucher.BrtoAmount.ToString("n", nfi)) 'The line item price multiplied by the quantity.
            csvLine.Add(String.Empty) 'The cost of one single line item.
            If Voucher.VatCode = 0 Then
              csvLine.Add("0") 'The VAT percentage for this line. See also Vat Codes.
            Else
              csvLine.Add(Cache(Of Vat).GetID(Voucher.VatCode).Percentage.ToString("0")) 'The VAT percentage for this line. See also Vat Codes.
            End If
            csvLine.Add(String.Empty) 'The unit of measurement for this line - e.g. pieces, gallons, kilos, boxes, etc.
            csvLine.Add(String.Empty) 'The price you pay for the item.
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
            ' The item row always posts to 1598, the same account the voucher is switched to
            ' below.
            csvLine.Add("1598") 'Kontantsalg
            csvLine.Add(String.Empty)
            If Voucher.AccountType = AccountTypeEnum.Sales AndAlso Voucher.Account >= 3000 Then
              csvLine.Add("S")
              csvLine.Add(If(Voucher.VatCode = 0, "vat_34", "vat_1"))
            Else
              csvLine.Add(String.Empty)
              csvLine.Add(String.Empty)
            End If

            extraVouchers.Add(MakeCsv(csvLine, ";"c))

            ' This voucher's dimension rows are kept with its held-back rows, so they follow the
            ' 1598 item row at the end of the file.
            extraVouchers.AddRange(MakeProcountorDimension(Voucher))

            ' The caller's Voucher object is changed here. With AccountType no longer Customer,
            ' the journal-line code below writes account 1598 and the voucher's own description,
            ' without the customer-specific handling.
            Voucher.Account = 1598   'Endre konto til kontantsalg. Rest av linje tas i bruk av default kode under.
            Voucher.AccountType = AccountTypeEnum.CashBankOther
          End If

          ' A new "N" header is written only when the voucher number differs from the previous
          ' journal-path voucher. Skipped lines and invoice-journal vouchers do not update
          ' lastVoucher.
          If lastVoucher <> Voucher.VoucherNo Then
            lastVoucher = Voucher.VoucherNo
            csvLine = New List(Of String)
            csvLine.Add("N") 'Order Type
            csvLine.Add("NOK") 'The currency code for the supplier's invoice - NOK, EUR, etc.
            csvLine.Add(String.Empty) 'The unique identifier (ID) of the supplier who sent the invoice.
            csvLine.Add(String.Empty) 'The name of the supplier who sent the invoice.
            csvLine.Add(String.Empty) 'The supplier's shipping cost for which the invoice details are being added.
            csvLine.Add(String.Empty) 'The supplier's internal invoice numbers, including shipping cost.
            ' Only the journal origin decides this label; every origin other than CashJournal is
            ' labelled "Webjournal".
            If Voucher.VoucherOrigin = VoucherOriginEnum.CashJournal Then
              csvLine.Add("Kassejournal")
            Else
              csvLine.Add("Webjournal")
            End If
            csvLine.Add(String.Empty) 'The supplier's phone number.
            csvLine.Add(String.Empty)
            csvLine.Add("t") 'Needs to be 't' if the supplier is a corporate supplier. Otherwise it can be blank.
            csvLine.Add(String.Empty) 'The shipping currency used when shipping the invoice. The specification Should be in Iso4217 Alpha-3 format - ISO 4217 Currency Codes.
            csvLine.Add(String.Empty) 'The shipping currency amount expressed in the shipping currency.
            csvLine.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy")) 'The supplier's invoice date.
            fileWriter.WriteLine(MakeCsv(csvLine, ";"c))
          End If

          csvLine = New List(Of String)
          csvLine.Add(String.Empty) 'Commodity Code
          ' Customer lines reaching this point are InvoicePaidCash ones, because other customer
          ' lines were switched to 1598 above. Their account number is appended to the description
          ' so it is not lost.
          If Voucher.AccountType = AccountTypeEnum.Customer Then
            csvLine.Add(CType(Voucher.VoucherNo, String) & " / " & Voucher.Description.Replace("/", "\") & " / " & CType(Voucher.Account, String)) 'Line item description.
          Else
            csvLine.Add(CType(Voucher.VoucherNo, String) & " / " & Voucher.Description.Replace("/", "\")) 'Line item description.
          End If
          csvLine.Add(String.Empty) 'Unique reference ID for the order. Required for deleting or updating orders.
          csvLine.Add(String.Empty) 'The customer's order reference number. If left blank this value will be taken from your system settings.
          csvLine.Add(String.Empty) 'The customer's internal order reference number.
          csvLine.Add(Voucher.BrtoAmount.ToString("n", nfi)) 'The line item price multiplied by the quantity.
          csvLine.Add(String.Empty) 'The cost of one single line item.
          If Voucher.VatCode = 0 Then
            csvLine.Add("0") 'The VAT percentage for this line. See also Vat Codes.
          Else
            csvLine.Add(Cache(Of Vat).GetID(Voucher.VatCode).Percentage.ToString("0")) 'The VAT percentage for this line. See also Vat Codes.
          End If
          csvLine.Add(String.Empty) 'The unit of measurement for this line - e.g. pieces, gallons, kilos, boxes, etc.
          csvLine.Add(String.Empty) 'The price you pay for the item.
          csvLine.Add(String.Empty)
          csvLine.Add(String.Empty)
          csvLine.Add(String.Empty)
          ' The customer account itself is not written; these lines post to account 1500.
          If Voucher.AccountType = AccountTypeEnum.Customer Then
            csvLine.Add("1500")
          Else
            csvLine.Add(Voucher.Account)
          End If
          csvLine.Add(String.Empty)
          If Voucher.AccountType = AccountTypeEnum.Sales AndAlso Voucher.Account >= 3000 Then
            csvLine.Add("S")
            csvLine.Add(If(Voucher.VatCode = 0, "vat_34", "vat_1"))
          Else
            csvLine.Add(String.Empty)
            csvLine.Add(String.Empty)
          End If
          fileWriter.WriteLine(MakeCsv(csvLine, ";"c))
          ' Dimension rows follow each journal line directly, written straight to the file.
          Dim extraLines = MakeProcountorDimension(Voucher)
          For Each extraLine In extraLines
            fileWriter.WriteLine(extraLine)
          Next
      End Select

    Next

    ' Writes the held-back cash-sale rows after all journal rows, in the order their vouchers were
    ' processed.
    If extraVouchers.Count > 0 Then
      For Each line In extraVouchers
        fileWriter.WriteLine(line)
      Next
    End If
    ' Flushes and releases the file before the path is returned.
    fileWriter.Close()

    Return FileName

  End Function

  ''' <summary>
  ''' Builds zero to three dimension rows for one voucher, in a fixed order: project, department,
  ''' object. Each row has the same six fields: empty, "DIMENSJON", "R", the dimension label, the
  ''' item's name and "100". Only numbers above zero produce a row.
  ''' </summary>
  Private Shared Function MakeProcountorDimension(ByVal voucher As Voucher) As String()
    Dim csvLine As List(Of String)
    Dim result As New List(Of String)
    If voucher.Project > 0 Then
      csvLine = New List(Of String)
      csvLine.Add(String.Empty) '0
      csvLine.Add("DIMENSJON") '1
      csvLine.Add("R") '2
      csvLine.Add("Prosjekt") '3
      ' The name comes from a Project object that has been given the voucher's project number;
      ' department and object names below are read the same way.
      Dim XProject As New Project
      XProject.ProjectNo = voucher.Project
      csvLine.Add(XProject.Name) '4
      csvLine.Add("100") '5
      result.Add(MakeCsv(csvLine, ";"c))
    End If
    If voucher.Department > 0 Then
      csvLine = New List(Of String)
      csvLine.Add(String.Empty) '0
      csvLine.Add("DIMENSJON") '1
      csvLine.Add("R") '2
      csvLine.Add("Avdeling") '3
      Dim XDepartment As New Department
      XDepartment.DepartmentNo = voucher.Department
      csvLine.Add(XDepartment.Name)
      csvLine.Add("100")
      result.Add(MakeCsv(csvLine, ";"c))
    End If
    If voucher.AcObject > 0 Then
      csvLine = New List(Of String)
      csvLine.Add(String.Empty) '0
      csvLine.Add("DIMENSJON") '1
      csvLine.Add("R") '2
      csvLine.Add("Objekt") '3
      Dim XAcObject As New AcObject
      XAcObject.AcObjectNo = voucher.AcObject
      csvLine.Add(XAcObject.Name)
      csvLine.Add("100")
      result.Add(MakeCsv(csvLine, ";"c))
    End If

    ' Returns an empty array when no dimension is set, so callers can loop over the result without
    ' a check.
    Return result.ToArray
  End Function

  ''' <summary>
  ''' Writes the PowerOffice Go layout and returns the final path. Each voucher that is not skipped
  ''' gives one row whose columns follow the header row. Unlike the Procountor export, the list is
  ''' not sorted and no voucher is modified.
  ''' </summary>
  Private Shared Function PowerOfficeGoToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

    Dim Setup As New Setup
    FileName = System.IO.Path.ChangeExtension(FileName, ".csv")
    Dim fileWriter As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

    Dim nfi As New System.Globalization.NumberFormatInfo
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = ","
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    ' A section marker line comes before the column header row.
    fileWriter.WriteLine($"[Vouchers]")
    ' 35 column names. Every data row below must add its fields in this same order, which is why
    ' the empty branches add exactly as many blank fields as the filled ones.
    Dim csvLine As New List(Of String)
    csvLine.Add($"VoucherNo")
    csvLine.Add($"DocumentDate")
    csvLine.Add($"VoucherType")
    csvLine.Add($"Account")
    csvLine.Add($"VAT")
    csvLine.Add($"Amount")
    csvLine.Add($"Currency")
    csvLine.Add($"CurrencyAmount")
    csvLine.Add($"InvoiceNo")
    csvLine.Add($"CID")
    csvLine.Add($"DueDate")
    csvLine.Add($"Description")
    csvLine.Add($"CustomerNo")
    csvLine.Add($"ContactName")
    csvLine.Add($"ContactGroup")
    csvLine.Add($"IsVatFree")
    csvLine.Add($"Phone")
    csvLine.Add($"Email")
    csvLine.Add($"OrganizationNo")
    csvLine.Add($"MailAddress1")
    csvLine.Add($"MailAddress2")
    csvLine.Add($"MailPostcode")
    csvLine.Add($"MailCity")
    csvLine.Add($"MailCountry")
    csvLine.Add($"DeliveryAddress1")
    csvLine.Add($"DeliveryPostcode")
    csvLine.Add($"DeliveryCity")
    csvLine.Add($"ProjectCode")
    csvLine.Add($"ProjectName")
    csvLine.Add($"ProjectStartDate")
    csvLine.Add($"ProjectEndDate")
    csvLine.Add($"ProjectStatus")
    csvLine.Add($"DepartmentCode")
    csvLine.Add($"DepartmentName")
    csvLine.Add($"InvoiceDelivery")
    fileWriter.WriteLine(MakeCsv(csvLine, ";"c))

    For Each Voucher As Voucher In Vouchers
      ' Zero-amount customer lines are kept here, unlike in the Procountor export, so customer
      ' contact data is still exported. Negative VAT codes are still skipped.
      If Voucher.VatCode < 0 OrElse (Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 AndAlso Voucher.AccountType <> AccountTypeEnum.Customer) Then
        Continue For
      End If
      csvLine = New List(Of String)
      csvLine.Add($"{Voucher.VoucherNo}")
      ' Day, month and four-digit year with no separators, the same format used for the due date
      ' and project dates.
      csvLine.Add($"{Voucher.VoucherDate.ToString("ddMMyyyy")}")
      ' Cash journal gives type 4, invoice journal gives 2 and every other origin gives 3.
      If Voucher.VoucherOrigin = VoucherOriginEnum.CashJournal Then
        csvLine.Add($"{4}")
      ElseIf Voucher.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
        csvLine.Add($"{2}")
      Else
        csvLine.Add($"{3}")
      End If

      ' For customer lines the account goes in the CustomerNo column further on, so Account is
      ' left blank.
      If Voucher.AccountType = AccountTypeEnum.Customer Then
        csvLine.Add(String.Empty)
      Else
        csvLine.Add($"{Voucher.Account}")
      End If

      ' VAT code 0 on a sales line uses the voucher's FreeVatCode, or "5" when that is empty. VAT
      ' code 0 on any other line writes "0".
      If Voucher.VatCode = 0 Then
        If Voucher.AccountType = AccountTypeEnum.Sales Then
          If String.IsNullOrEmpty(Voucher.FreeVatCode) Then
            csvLine.Add($"{5}")
          Else
            csvLine.Add($"{Voucher.FreeVatCode}")
          End If
        Else
          csvLine.Add($"{0}")
        End If
      Else
        ' A non-empty external VAT code on the Vat record takes priority over the percentage
        ' ranges below.
        If Not Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode = String.Empty Then
          csvLine.Add($"{Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode}")
        Else
          ' Ranges are inclusive. A 15 percent rate with no external code writes "31", 10 percent
          ' writes "32", and 25 percent falls to "3".
          Select Case Cache(Of Vat).GetID(Voucher.VatCode).Percentage
            Case 6 To 12  ' Næringsmiddel.
              csvLine.Add($"{32}")
            Case 13 To 18  ' Standardsats
              csvLine.Add($"{31}")
            Case Else
              csvLine.Add($"{3}")
          End Select
        End If
      End If

      ' Gross amount with its own sign, in the comma-decimal format.
      csvLine.Add($"{Voucher.BrtoAmount.ToString("n", nfi)}")

      ' When GetCurrency returns Nothing, both the currency code and the currency amount stay
      ' empty.
      Dim Currency = GetCurrency(Voucher.Currency)
      If Currency Is Nothing Then
        csvLine.Add($"")
        csvLine.Add($"")
      Else
        csvLine.Add($"{Currency.ISO}")
        csvLine.Add($"{Voucher.CurrencyAmount.ToString("n", nfi)}")
      End If

      ' Only a voucher with a due date counts as an invoice here. It gets the voucher number as
      ' invoice number, the KID code and the due date; otherwise all three columns stay empty.
      If Voucher.DueDate IsNot Nothing Then
        csvLine.Add($"{Voucher.VoucherNo}")
        csvLine.Add($"{Voucher.KidCode}")
        csvLine.Add($"{Voucher.DueDate.Value.ToString("ddMMyyyy")}")
      Else
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
      End If

      csvLine.Add($"{Voucher.Description}")

      ' Customer block of 15 columns: CustomerNo and then 14 contact fields.
      If Voucher.AccountType = AccountTypeEnum.Customer Then
        csvLine.Add($"{Voucher.Account}")
        If Voucher.Customer IsNot Nothing Then
          ' Contact fields are filled only when the voucher's account equals the customer's
          ' number; otherwise the account is written with 14 blanks.
          If Voucher.Account = Voucher.Customer.CustomerNo Then
            With Voucher.Customer
              csvLine.Add($"{.Name}")
              csvLine.Add($"{.CustomerGroup.Name}")
              ' Interpolating a Boolean writes "True" or "False", inverted from VatTax.
              csvLine.Add($"{Not .VatTax}")
              csvLine.Add($"{.Telephone}")
              If String.IsNullOrEmpty(.InvoiceEmail) Then
                csvLine.Add($"{.Email}")
              Else
                csvLine.Add($"{.InvoiceEmail}")
              End If
              csvLine.Add($"{.CompanyNo}")
              csvLine.Add($"{.MailingAddress}")
              csvLine.Add($"{.MailingAddress2}")
              csvLine.Add($"{.MailingZip}")
              csvLine.Add($"{.MailingCity}")
              csvLine.Add($"{.MailingCountry.Alpha2}")
              csvLine.Add($"{.VisitingAddress}")
              csvLine.Add($"{.VisitingZip}")
              csvLine.Add($"{.VisitingCity}")
            End With
          Else
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
            csvLine.Add($"")
          End If
        Else
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
          csvLine.Add($"")
        End If
      Else
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
      End If

      ' Project block of five columns: code, name, start date, end date (empty when there is no
      ' stop date) and status.
      If Voucher.Project > 0 Then
        csvLine.Add($"{Voucher.Project}")
        Dim XProject As New Project
        XProject.ProjectNo = Voucher.Project
        csvLine.Add($"{XProject.Name}")
        csvLine.Add($"{XProject.StartDate.ToString("ddMMyyyy")}")
        csvLine.Add($"{If(XProject.StopDate IsNot Nothing, XProject.StopDate.Value.ToString("ddMMyyyy"), String.Empty)}")
        Select Case XProject.Status
          ' Active maps to 2; Budget and Passive both map to 3.
          Case ActivePassivEnum.Active
            csvLine.Add($"{2}")
          Case ActivePassivEnum.Budget, ActivePassivEnum.Passive
            csvLine.Add($"{3}")
        End Select
      Else
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
        csvLine.Add($"")
      End If

      ' Department block of two columns: number and name. It is left blank when the voucher has no
      ' department.
      If Voucher.Department > 0 Then
        csvLine.Add($"{Voucher.Department}")
        Dim XDepartment As New Department
        XDepartment.DepartmentNo = Voucher.Department
        csvLine.Add($"{XDepartment.Name}")
      Else
        csvLine.Add($"")
        csvLine.Add($"")
      End If

      ' The invoice delivery value is added only for InvoicePaidCash vouchers whose account
      ' matches the customer. EHF invoicing gives 3, a missing invoice e-mail gives 2, and
      ' otherwise 1 is written.
      If Voucher.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
        If Voucher.Customer IsNot Nothing Then
          If Voucher.Account = Voucher.Customer.CustomerNo Then
            With Voucher.Customer
              If .EHFInvoice Then
                csvLine.Add($"{3}")
              ElseIf String.IsNullOrEmpty(.InvoiceEmail) Then
                csvLine.Add($"{2}")
              Else
                csvLine.Add($"{1}")
              End If
            End With
          End If
        End If
      End If

      ' Each voucher's row is written as soon as it is built, in the input order of the list.
      fileWriter.WriteLine(MakeCsv(csvLine, ";"c))
    Next

    fileWriter.Close()

    Return FileName

  End Function

End Class
