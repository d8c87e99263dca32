' Writes lists of vouchers to import files for several accounting systems, with one Shared
' function per target layout. Each function opens Windows-1252 writers that overwrite any existing
' file, makes one or two passes over the same voucher list, closes the writers and returns the
' path or paths actually written, which may differ from the name passed in. Three of the layouts
' first write one customer record per distinct customer number; Duett writes customer records as
' it meets them in the voucher loop. Voucher lines are skipped when the amount rounds to zero, and
' negative VAT codes are skipped except in Duett without business codes. VAT details come from
' Cache(Of Vat).GetID, which maps an internal VAT code to an external code, a rate and a sales
' account.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports PELLANOR
Imports JSWC.EventArguments
Imports JSWC.Icc6
Imports DRANEVEX.Payment

Partial Public Class ElectronicVouchers

#Region "Altering regnskapsimportfiler"
    ''' <summary>
    ''' Writes a semicolon-separated file to FileName unchanged: first one K2 row per distinct
    ''' customer, then one K1 or H1 row per exported voucher. It returns the same FileName it
    ''' was given.
    ''' </summary>
    Private Shared Function AxaptaToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        Dim Setup As New Setup()
        ' Append is False, so an existing file at this path is replaced rather than extended.
        Dim recordFile As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))
        ' A fixed NumberFormatInfo makes amounts independent of the machine's culture. With
        ' the "0.00" format below, -1234.5 is written as "-1234.50".
        Dim cultureInfo As New NumberFormatInfo()
        cultureInfo.NumberDecimalDigits = 2
        cultureInfo.NumberDecimalSeparator = "."
        cultureInfo.NumberGroupSeparator = String.Empty
        cultureInfo.NegativeSign = "-"

        ' Holds the customer numbers already written, so a customer referenced by several
        ' vouchers gets only one K2 row.
        Dim CustomerExported As New List(Of Integer)
        For Each Voucher As Voucher In Vouchers
            ' This first pass has no amount or VAT filter. A customer is therefore exported
            ' even when all of its vouchers are later skipped.
            If Voucher.Customer IsNot Nothing Then
                If Not CustomerExported.Contains(Voucher.Customer.CustomerNo) Then
                    CustomerExported.Add(Voucher.Customer.CustomerNo)

                    ' Columns are positional: each empty field is a bare separator. Adding or
                    ' removing a single ";" shifts every later column, so keep the count when
                    ' editing.
                    recordFile.Write("K2")                        '1. Post type
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.CustomerNo) '2. Customer Number
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.Name)       '3. Customer Name
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.MailingAddress)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.MailingAddress2)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.MailingZip)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.MailingCity)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.Telephone)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.Telefax)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.Phone)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.Email)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.CompanyNo)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Customer.Contact)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.WriteLine()
                End If
            End If
        Next

        ' Second pass: one row per voucher that has a non-negative VAT code and a non-zero
        ' rounded amount.
        For Each Voucher As Voucher In Vouchers
            If Voucher.VatCode >= 0 Then
                ' Rounds to two decimals away from zero before testing. 0.004 becomes 0 and is
                ' skipped, while 0.005 becomes 0.01 and is kept. The test uses Amount, even
                ' though the row prints BrtoAmount.
                If Not Math.Round(Voucher.Amount, 2, System.MidpointRounding.AwayFromZero) = 0 Then
                    ' Vouchers on customer accounts are tagged K1. Vouchers on every other
                    ' account type are tagged H1.
                    If Voucher.AccountType = AccountTypeEnum.Customer Then
                        recordFile.Write("K1")                          '1. Post type
                    Else
                        recordFile.Write("H1")                          '1. Post type
                    End If
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Account)                   '3. Account no.
                    recordFile.Write(";"c)
                    ' ToShortDateString follows the current thread culture, so this date text
                    ' depends on the machine's regional settings. The same date fills both the
                    ' posting and voucher date columns.
                    recordFile.Write(Voucher.VoucherDate.ToShortDateString()) '4. Posting Date
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.VoucherDate.ToShortDateString()) '5. Voucher date (same as posting)
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.VoucherNo)                 '6. Voucher no.
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.VoucherNo)                 '7. External document no.
                    recordFile.Write(";"c)
                    ' Without a due date the field stays empty, but the separator after it is
                    ' still written so later columns keep their positions.
                    If Voucher.DueDate.HasValue Then
                        recordFile.Write(Voucher.DueDate.Value.ToShortDateString)  '8. Due date
                    End If
                    recordFile.Write(";"c)
                    recordFile.Write(Voucher.Description)

                    recordFile.Write(";"c)
                    ' The gross amount goes here with "." as the decimal point and no
                    ' grouping.
                    recordFile.Write(Voucher.BrtoAmount.ToString("0.00", cultureInfo))         '9. Invoice amount
                    recordFile.Write(";"c)
                    If Not Voucher.KidCode Is Nothing Then
                        recordFile.Write(Voucher.KidCode)                  '10. Payment KIDs
                    End If
                    recordFile.Write(";"c)
                    ' Department and project are left empty when they are zero or negative,
                    ' rather than being written as 0.
                    If Voucher.Department > 0 Then
                        recordFile.Write(Voucher.Department)               '11. Department
                    End If
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    If Voucher.Project > 0 Then
                        recordFile.Write(Voucher.Project)                  '14. Project
                    End If
                    recordFile.Write(";"c)
                    recordFile.Write(";"c)
                    recordFile.WriteLine()
                End If
            End If
        Next

        ' Close flushes the writer's buffer, so the file is incomplete until this line runs.
        recordFile.Close()

        Return FileName
    End Function
    ''' <summary>
    ''' Writes one tab-separated row per exported voucher, with no separate customer rows.
    ''' Customer details are appended inline on customer-account rows. Returns the name with its
    ''' extension forced to .txt.
    ''' </summary>
    Private Shared Function ALTALIOToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        Dim Setup As New Setup()
        ' ChangeExtension replaces any existing extension, so "export.csv" becomes
        ' "export.txt". Callers must use the returned name.
        FileName = Path.ChangeExtension(FileName, ".txt")

        Dim recordFile As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        For Each Voucher As Voucher In Vouchers
            If Voucher.VatCode >= 0 Then
                If Not Math.Round(Voucher.Amount, 2, System.MidpointRounding.AwayFromZero) = 0 Then
                    ' Eight digits, year then month then day, with no separators, whatever the
                    ' culture.
                    recordFile.Write(Voucher.VoucherDate.ToString("yyyyMMdd")) '3. Transaction date
                    recordFile.Write(vbTab)
                    recordFile.Write(Voucher.VoucherNo)               '4. Voucher Number
                    recordFile.Write(vbTab)
                    recordFile.Write(Voucher.Debit)                   '5. Debit
                    recordFile.Write(vbTab)
                    recordFile.Write(Voucher.Credit)                  '6. Credit
                    recordFile.Write(vbTab)
                    ' Uses AccountingBrtoAmount with the invariant culture, so 1234.5 is
                    ' written as "1234.50".
                    recordFile.Write(Voucher.AccountingBrtoAmount.ToString("0.00", CultureInfo.InvariantCulture))         '7. Amount
                    recordFile.Write(vbTab)
                    ' VAT column: a positive code is replaced by its ExternalVatCode when one
                    ' is set, otherwise the internal number is written. A zero code uses
                    ' FreeVatCode if present, else 0. For example, code 3 with external "31"
                    ' writes 31, and code 3 with no external code writes 3.
                    If Voucher.VatCode > 0 Then '8. Vat code
                        If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                            recordFile.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                        Else
                            recordFile.Write(Voucher.VatCode)
                        End If
                    ElseIf (Voucher.FreeVatCode <> String.Empty) Then
                        recordFile.Write(Voucher.FreeVatCode)
                    Else
                        recordFile.Write(0)
                    End If
                    recordFile.Write(vbTab)
                    ' Unlike the other layouts, department and project are written even when
                    ' they are 0.
                    recordFile.Write(Voucher.Department)              '9. Department
                    recordFile.Write(vbTab)
                    recordFile.Write(Voucher.Project)                 '10. Project
                    recordFile.Write(vbTab)
                    If Voucher.InvoiceNo > 0 Then '11. Invoice number
                        recordFile.Write(Voucher.InvoiceNo)
                    End If
                    recordFile.Write(vbTab)
                    If Voucher.DueDate.HasValue Then
                        ' DateTime's parameterless ToString uses the current culture and
                        ' includes the time of day, so this column is not in the yyyyMMdd form
                        ' used for the transaction date.
                        recordFile.Write(Voucher.DueDate.Value)           '12. Due Date
                    End If
                    recordFile.Write(vbTab)
                    recordFile.Write(Voucher.KidCode)                 '13. KIDKode
                    recordFile.Write(vbTab)
                    ' Only customer-account rows get the ten customer columns. Rows for other
                    ' account types end after the KID column, so row length varies by account
                    ' type.
                    If Voucher.AccountType = AccountTypeEnum.Customer Then
                        If Not Voucher.Customer Is Nothing Then
                            recordFile.Write(Voucher.Customer.CustomerNo)     '14. Customer Number 
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.Name)           '15. Customer Name
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.MailingAddress)  '16. Customer Address 1
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.MailingAddress2) '17. Customer Address 2
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.MailingZip)    '18. Customer Zip Code 
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.MailingCity)   '19. Customer City 
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.MailingCountry)   '20. Customer Country 
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.Telephone)      '21. Customer Telephone 
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.Phone)        '22. Customer Telephone2 
                            recordFile.Write(vbTab)
                            recordFile.Write(Voucher.Customer.Email)          '23. Customer Email 
                        Else
                            ' With no Customer attached, these nine tabs keep the same column
                            ' count as the ten-field branch above.
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                            recordFile.Write(vbTab)
                        End If
                    End If
                    recordFile.WriteLine()
                End If
            End If
        Next

        recordFile.Close()

        Return FileName
    End Function
    ''' <summary>
    ''' Writes a semicolon-separated .txt file from a 19-field list per voucher. For a positive
    ''' VAT code it writes a second row that posts the VAT portion to the VAT's sales account.
    ''' Returns the renamed file.
    ''' </summary>
    Private Shared Function AjourToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        Dim Setup As New Setup()
        ' Amounts below are formatted with this provider but no format string, so they get "."
        ' as the decimal point and no grouping, but not a forced two decimals.
        Dim cultureInfo As New NumberFormatInfo()
        cultureInfo.NumberDecimalDigits = 2
        cultureInfo.NumberDecimalSeparator = "."
        cultureInfo.NumberGroupSeparator = String.Empty
        cultureInfo.NegativeSign = "-"


        FileName = Path.ChangeExtension(FileName, ".txt")

        Dim recordFile As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        For Each voucher As Voucher In Vouchers
            If voucher.VatCode >= 0 Then
                If Not Math.Round(voucher.Amount, 2, System.MidpointRounding.AwayFromZero) = 0 Then
                    ' The list index matches the column numbers in the comments (0 to 18). The
                    ' list is rebuilt for each voucher and then reused for that voucher's VAT
                    ' row.
                    Dim Fields As New List(Of String)

                    '0: External system code
                    Fields.Add("AJOURPC")                              '0 System
                    Fields.Add(voucher.VoucherNo)                      '1 IntegrasjonsID
                    Fields.Add(voucher.VoucherDate.ToString("yyyyMMdd"))     '2 Dato (0)
                    ' Customer lines take their voucher type from Setup: credit note when
                    ' Amount is negative, otherwise invoice. They post against the fixed
                    ' counter account 1510 with empty VAT columns, and the customer account
                    ' goes in column 8. All other lines use the general type with their own
                    ' account in column 4.
                    If voucher.AccountType = AccountTypeEnum.Customer Then
                        If voucher.Amount < 0 Then
                            Fields.Add(Setup.VoucherTypeCreditNote)            '3 Bilagstype (Type)
                        Else
                            Fields.Add(Setup.VoucherTypeInvoice)               '3 Bilagstype (Type)
                        End If
                        Fields.Add(1510)                                       '4 Tellerkontonr
                        Fields.Add(String.Empty)                               '5 Mva.kode
                        Fields.Add(String.Empty)                               '6 Mva.sats
                        Fields.Add(voucher.Amount.ToString(cultureInfo))       '7 Beløp
                        Fields.Add(voucher.Account)                            '8 Kreditor/debitor
                    Else
                        Fields.Add(Setup.VoucherTypeGeneral)          '3 Bilagstype (Type)
                        Fields.Add(voucher.Account)                        '4 Tellerkontonr
                        ' The VAT code mapping is the same as in ALTALIOToDisk, and column 6
                        ' carries the cached VAT Percentage. A zero VAT code gives FreeVatCode
                        ' or 0, with rate "0".
                        If voucher.VatCode > 0 Then
                            If Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode <> String.Empty Then
                                Fields.Add(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode) '5 Mva.kode
                            Else
                                Fields.Add(voucher.VatCode)                    '5 Mva.kode
                            End If
                            Fields.Add(Cache(Of Vat).GetID(voucher.VatCode).Percentage.ToString(cultureInfo)) '6 Mva.sats
                        Else
                            If voucher.FreeVatCode <> String.Empty Then
                                Fields.Add(voucher.FreeVatCode)                    '5 Mva.kode
                            Else
                                Fields.Add(0)                                   '5 Mva.kode
                            End If
                            Fields.Add(0.ToString(cultureInfo))                '6 Mva.sats
                        End If
                        Fields.Add(voucher.Amount.ToString(cultureInfo))       '7 Beløp
                        Fields.Add(String.Empty)                               '8 Kreditor/debitor
                    End If
                    Fields.Add(String.Empty)                         '9 Termin
                    ' Name and address are filled whenever a Customer is attached, regardless
                    ' of the account type.
                    If Not voucher.Customer Is Nothing Then           '10-13 Navn og adresse (Kun for kundenummer)
                        Fields.Add(voucher.Customer.Name)
                        Fields.Add(voucher.Customer.MailingAddress)
                        Fields.Add(voucher.Customer.MailingZip)
                        Fields.Add(voucher.Customer.MailingCity)
                    Else
                        Fields.Add(String.Empty)
                        Fields.Add(String.Empty)
                        Fields.Add(String.Empty)
                        Fields.Add(String.Empty)
                    End If
                    ' Columns 14 to 16 are written together: voucher number, KID and due date
                    ' when a due date exists, otherwise all three are empty.
                    If voucher.DueDate.HasValue Then    '14-16 Forfall
                        Fields.Add(voucher.VoucherNo)
                        Fields.Add(voucher.KidCode)
                        Fields.Add(voucher.DueDate.Value.ToString("yyyyMMdd"))
                    Else
                        Fields.Add(String.Empty)
                        Fields.Add(String.Empty)
                        Fields.Add(String.Empty)
                    End If
                    If voucher.Department > 0 Then
                        Fields.Add(voucher.Department)  '17 Avdeling
                    Else
                        Fields.Add(String.Empty)  '17 Avdeling
                    End If

                    If voucher.Project > 0 Then
                        Fields.Add(voucher.Project)  '18 Prosjekt
                    Else
                        Fields.Add(String.Empty)  '18 Prosjekt
                    End If
                    ' The first row is written before the list is modified below. Reordering
                    ' these steps would lose the original account, VAT and amount values.
                    recordFile.WriteLine(MakeFields(Fields, ";"c))

                    ' The VAT row copies every other column from the main row. Column 4
                    ' becomes the VAT's sales account, the VAT code and rate are cleared, and
                    ' the amount is gross minus net. For example, BrtoAmount 125 and Amount
                    ' 100 give a second row of 25.
                    If voucher.VatCode > 0 Then
                        Fields(4) = Cache(Of Vat).GetID(voucher.VatCode).AccountSale
                        Fields(5) = String.Empty
                        Fields(6) = String.Empty
                        Fields(7) = voucher.BrtoAmount - voucher.Amount
                        recordFile.WriteLine(MakeFields(Fields, ";"c))
                    End If
                End If
            End If
        Next

        recordFile.Close()

        Return FileName
    End Function

    ''' <summary>
    ''' Writes a fixed-width file. A header record starting with "9" comes first, then one "8"
    ''' record per distinct customer, then one "7" record per exported voucher. Every field is
    ''' padded and cut to its exact width so columns line up.
    ''' </summary>
    Private Shared Function InfoEasyToDisk(FileName As String, Vouchers As List(Of Voucher), companyNo As String) As String
        Dim Setup As New Setup()
        Dim ledger As String = String.Empty
        ' companyNo may carry a ledger after a pipe. "12|A01" gives company "12" and ledger
        ' "A01", while "12" alone gives an empty ledger. A blank value defaults to "001", and
        ' anything after a second pipe is ignored.
        If String.IsNullOrWhiteSpace(companyNo) Then
            companyNo = "001"
        Else
            Dim xs() As String = companyNo.Split("|"c)
            companyNo = xs(0).Trim()
            If xs.Count > 1 Then
                ledger = xs(1).Trim()
            End If
        End If

        ' Prefixes the file name with DKT and the company number but keeps the extension. For
        ' example, out\bilag.txt with company 12 becomes out\DKT12bilag.txt.
        FileName = Path.GetDirectoryName(FileName) & "\DKT" & companyNo & Path.GetFileName(FileName)

        Dim recordFile As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        ' The header is 76 characters: 1 + 5 + 6 + 12 + 2 + 50. Its period is the current year
        ' and month from the clock, not taken from any voucher.
        recordFile.Write("9")                                        '1. len 1    
        recordFile.Write("    0")                                    '2. Len 5
        recordFile.Write(Now.ToString("yyyyMM"))                     '3. len 6
        recordFile.Write("Galderel".PadRight(12))                     '4. len 12
        recordFile.Write("  ")                                       '5. len 2
        recordFile.Write(Space(50))
        recordFile.WriteLine()

        Dim cultureInfo As New NumberFormatInfo()
        cultureInfo.NumberDecimalDigits = 2
        cultureInfo.NumberDecimalSeparator = "."
        cultureInfo.NumberGroupSeparator = String.Empty
        cultureInfo.NegativeSign = "-"

        ' Same one-record-per-customer rule as in AxaptaToDisk. This pass also ignores amounts
        ' and VAT codes.
        Dim CustomerExported As New List(Of Integer)
        For Each voucher As Voucher In Vouchers
            If voucher.Customer IsNot Nothing Then
                If Not CustomerExported.Contains(voucher.Customer.CustomerNo) Then
                    CustomerExported.Add(voucher.Customer.CustomerNo)

                    ' Each string field is PadRight then Substring to an exact width, so short
                    ' values are space-filled and long ones are cut. A 40-character name keeps
                    ' its first 30 characters. Every customer string used here, and
                    ' MailingCountry, must be non-Nothing, or PadRight throws.
                    recordFile.Write("8")                    '1. len 1 
                    recordFile.Write(" ")                    '2. len 1
                    ' Numbers are right-aligned, but Substring keeps the leftmost characters,
                    ' so the seven-digit customer number 1234567 is written as "123456".
                    recordFile.Write(voucher.Customer.CustomerNo.ToString.PadLeft(6).Substring(0, 6))       '3. Customer Number    len 6
                    recordFile.Write(voucher.Customer.Name.PadRight(15).Substring(0, 15))                     '4. Customer name 15 len 15
                    recordFile.Write(voucher.Customer.Name.PadRight(30).Substring(0, 30))                     '5. Customer name 30 len 30
                    recordFile.Write(voucher.Customer.Contact.PadRight(30).Substring(0, 30))                  '6. Customer contact len 30
                    recordFile.Write(voucher.Customer.MailingAddress.PadRight(30).Substring(0, 30))          '7. Customer Address 1 len 30
                    recordFile.Write(voucher.Customer.MailingAddress2.PadRight(30).Substring(0, 30))         '8. Customer Address 2 len 30
                    recordFile.Write(voucher.Customer.MailingZip.PadRight(6).Substring(0, 6))                 '9. Customer Zip code len 6
                    recordFile.Write(voucher.Customer.MailingCity.PadRight(23).Substring(0, 23))             '10. Customer City len 23
                    recordFile.Write(voucher.Customer.MailingCountry.Name.PadRight(23).Substring(0, 23))             '10. Customer Country len 23
                    recordFile.Write(voucher.Customer.Telephone.PadRight(13).Substring(0, 13))                '11. tellophone len 13
                    recordFile.Write(voucher.Customer.Phone.PadRight(13).Substring(0, 13))                   '12. Phone len 13
                    recordFile.Write(voucher.Customer.Telefax.PadRight(13).Substring(0, 13))                  '13. Phone 3 len 13
                    recordFile.Write(Space(13))
                    recordFile.Write(voucher.Customer.Email.PadRight(50).Substring(0, 50))                     '14. Email len 50
                    ' The ledger parsed from companyNo fills this 4-character column.
                    recordFile.Write(ledger.PadRight(4).Substring(0, 4))                  '15. Avdeling falt len 4
                    recordFile.Write(Space(45))                       '18. Consern len 45
                    recordFile.Write(voucher.Customer.CompanyNo.PadRight(18).Substring(0, 18))              '18. Nr artsregister  len 18
                    ' From here to the final customer number, the literals and Space calls are
                    ' fixed filler fields. Each literal's length is its column width, so
                    ' changing any of them shifts every later column.
                    recordFile.Write(Space(6))                  '21. Kennitala IBAN  len 6
                    recordFile.Write("1")                       '21. Kennitala IBAN  len 1
                    recordFile.Write(Space(13))                      '21. Kennitala  len 13
                    recordFile.Write(voucher.Customer.Contact.PadRight(35).Substring(0, 35))           '22. Navn kontakt  len 35
                    recordFile.Write("0")                      '24Kode mottar elektronisk faktura len 1
                    recordFile.Write("  ")                      '24Kode mottar elektronisk faktura len 2
                    recordFile.Write("N")                      '24valutakode  len 1 fast
                    recordFile.Write("       0")               '24Konto  len 8
                    recordFile.Write("   0")                   '25Alfakode len 4
                    recordFile.Write("12")                     '26kontraktsnr ( fast 12) len 2
                    recordFile.Write("NOK  ")                      '27Valutakode len 5
                    recordFile.Write("0")                      '28tot oppnaelse len 1
                    recordFile.Write("J")                      '29F/lodrett len 1
                    recordFile.Write("bb.00")                      '30Ingen pakkelinje len 5
                    recordFile.Write(" ")                      '31Lageradresse len 1
                    recordFile.Write("0")                      '32Tilgodebeh.pec len 1
                    recordFile.Write(" 0")                      '32Tilgodebeh.pec len 2
                    recordFile.Write("bb.00")                      '33F/ leveringsdato len 5
                    recordFile.Write("     0")                      '32Tilgodebeh.pec len 6
                    recordFile.Write(Space(25))                      '33F/ leveringsdato len 25
                    recordFile.Write(Space(9))                      '34valutakode len 9
                    recordFile.Write(Space(14))                      '33F/ leveringsdato len 14                     
                    ' The customer number is repeated at the end of the record, right-aligned
                    ' in 9 characters.
                    recordFile.Write(voucher.Customer.CustomerNo.ToString.PadLeft(9).Substring(0, 9))    '35. Customer Number    len 9
                    recordFile.WriteLine()
                End If
            End If
        Next

        ' Voucher records use the same non-negative VAT and non-zero rounded amount filter as
        ' the other layouts.
        For Each voucher As Voucher In Vouchers
            If voucher.VatCode >= 0 Then
                If Not Math.Round(voucher.Amount, 2, System.MidpointRounding.AwayFromZero) = 0 Then
                    recordFile.Write(7)                '1. len 1    
                    recordFile.Write("    0")                                    '2. Len 5
                    ' The period is the voucher's own year (4 digits) and month (2 digits),
                    ' unlike the header, which uses the current clock.
                    recordFile.Write(voucher.VoucherDate.Year.ToString("0000"))    '3. Len 4
                    recordFile.Write(voucher.VoucherDate.Month.ToString("00"))     '3. Len 2
                    ' Zero-filled to nine digits, so 1234 becomes "000001234". No Substring
                    ' follows, so a longer number is written whole.
                    recordFile.Write(voucher.VoucherNo.ToString.PadLeft(9, "0"c))  '4. len 9
                    ' Second 9-wide number: a cash-paid invoice uses its InvoiceNo,
                    ' zero-filled. Other customer lines repeat the voucher number,
                    ' space-filled. All remaining lines get eight spaces followed by 0.
                    If voucher.VoucherType = VoucherTypeEnum.InvoicePaidCash Then  '5. len 9
                        recordFile.Write(voucher.InvoiceNo.ToString.PadLeft(9, "0"c))
                    ElseIf voucher.AccountType = AccountTypeEnum.Customer Then
                        recordFile.Write(voucher.VoucherNo.ToString.PadLeft(9))
                    Else
                        recordFile.Write("        0")
                    End If
                    recordFile.Write(voucher.VoucherDate.ToString("yyyyMMdd"))             '6. Len 8
                    If voucher.DueDate.HasValue Then
                        recordFile.Write(voucher.DueDate.Value.ToString("yyyyMMdd"))       '7. Len 8
                    Else
                        ' Without a due date, seven spaces and 0 keep the 8-character width.
                        recordFile.Write("       0")
                    End If
                    ' The two-character voucher type comes from Setup, zero-filled on the left
                    ' and cut to 2. "4" becomes "04" and "123" becomes "12". Empty settings
                    ' fall back to "03" for credit notes and general lines and "04" for
                    ' invoices.
                    If voucher.AccountType = AccountTypeEnum.Customer Then
                        If voucher.Amount < 0 Then
                            If Not Setup.VoucherTypeCreditNote = String.Empty Then
                                recordFile.Write(Setup.VoucherTypeCreditNote.PadLeft(2, "0"c).Substring(0, 2)) '9. VoucherType  CreditVoucher
                            Else
                                recordFile.Write("03")        '9. VoucherType  CreditVoucher
                            End If
                        Else
                            If Not Setup.VoucherTypeInvoice = String.Empty Then
                                recordFile.Write(Setup.VoucherTypeInvoice.PadLeft(2, "0"c).Substring(0, 2)) '9. VoucherType Invoice
                            Else
                                recordFile.Write("04")                  '9. VoucherType Invoice
                            End If
                        End If
                    Else
                        If Not Setup.VoucherTypeGeneral = String.Empty Then
                            recordFile.Write(Setup.VoucherTypeGeneral.PadLeft(2, "0"c).Substring(0, 2)) '9. VoucherType General
                        Else
                            recordFile.Write("03")                  '9. VoucherType General
                        End If

                    End If
                    ' VatChart is computed once and written twice in different widths. A zero
                    ' code uses FreeVatCode or "0", and a positive code uses ExternalVatCode
                    ' or "3". Negative codes never reach this point because of the filter
                    ' above.
                    Dim VatChart As String
                    If voucher.VatCode = 0 Then
                        If (voucher.FreeVatCode <> String.Empty) Then
                            VatChart = voucher.FreeVatCode
                        Else
                            VatChart = "0"
                        End If
                    Else
                        If Not Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode = String.Empty Then
                            VatChart = Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode
                        Else
                            VatChart = "3"
                        End If
                    End If
                    ' Only the first character is kept here, so an external code "31" is
                    ' written as "3".
                    recordFile.Write(VatChart.PadLeft(1, "0"c).Substring(0, 1))              '10. Fakturalinjetype Len 1 FastTekst
                    ' The account kind is R for customer accounts and H for everything else.
                    If voucher.AccountType = AccountTypeEnum.Customer Then
                        recordFile.Write("R")                '11. kontotype
                    Else
                        recordFile.Write("H")                '11. kontotype
                    End If
                    ' The account is right-aligned in 6, and the department is formatted
                    ' without decimals and right-aligned in 3.
                    recordFile.Write(voucher.Account.ToString.PadLeft(6, " "c).Substring(0, 6))    '12. Leidger account
                    recordFile.Write(voucher.Department.ToString("0").PadLeft(3).Substring(0, 3))    '13. Department
                    recordFile.Write("     0")                  '14. Artikkel nr
                    recordFile.Write("     0")                  '15. Artikkel nr
                    recordFile.Write("     0")                  '16. Artikkel nr
                    recordFile.Write(Space(14))         '17 Navn len 14
                    recordFile.Write(Space(2))         '18 valutakode, Len 2
                    recordFile.Write(" ")                   '20 F/ Diverse/ papir/eksemplarer
                    recordFile.Write(Space(6))              '21 Antall varelinjer art1navn
                    ' The gross amount is right-aligned in 14 characters with "." as the
                    ' decimal point. -1234.5 is written as six spaces followed by "-1234.50".
                    ' The same text fills the currency-amount field, with fixed NOK and rate
                    ' 100.000.
                    recordFile.Write(voucher.BrtoAmount.ToString("0.00", cultureInfo).PadLeft(14))  '22 Netto forhandler kr.øre
                    recordFile.Write("NOK  ")             '23 Valutakode
                    recordFile.Write(" 100.000")              '24 Kurs
                    recordFile.Write(voucher.BrtoAmount.ToString("0.00", cultureInfo).PadLeft(14)) '25 Netto forhandler valuta
                    ' The description is cut to 12 characters here and written again later at
                    ' 50 characters.
                    recordFile.Write(voucher.Description.PadRight(12).Substring(0, 12))         '26 Varetekst
                    recordFile.Write(voucher.Project.ToString.PadLeft(6).Substring(0, 6))  '27 Prosjekt
                    recordFile.Write("     0")                         '28 konto
                    recordFile.Write("        0")          '18. MVA soner   varelinjens gruppenr
                    recordFile.Write("bbbbbb.00")        '30 Noss method   20 TEGN 5 dec
                    recordFile.Write("     0")                          '31 Momkode   4decnot
                    recordFile.Write("  0")                 '32 Kode 2 tegn 0
                    recordFile.Write("bbbb.00")                          '33 2-tegn 3-tegn 0
                    recordFile.Write(" 0")                       '32 Kontrollkode 1 tegn

                    recordFile.Write(Space(14))           '34 Postens levdato                                           
                    ' The KID is space-padded to 32 characters. When there is no KID, 32
                    ' spaces keep the record aligned.
                    If voucher.KidCode IsNot Nothing Then
                        recordFile.Write(voucher.KidCode.PadRight(32).Substring(0))         '27 text 32 tegn              
                    Else
                        recordFile.Write(Space(32))
                    End If
                    ' The 69- and 392-character fillers position the long description. Their
                    ' lengths fix every later offset in the record.
                    recordFile.Write(Space(69))                                       '20 Varetekst
                    recordFile.Write(Space(392))
                    recordFile.Write(voucher.Description.PadRight(50).Substring(0, 50))         '22 Varenavn 50 tegn

                    ' VatChart again, zero-filled to 3 characters: "5" becomes "005" and
                    ' "1234" becomes "123".
                    recordFile.Write(VatChart.PadLeft(3, "0"c).Substring(0, 3))      '23 program sone
                    recordFile.Write(Space(43))
                    ' Trailing fields: project, account and department, each right-aligned in
                    ' 9, with 27 spaces between project and account.
                    recordFile.Write(voucher.Project.ToString.PadLeft(9).Substring(0, 9))      '25 art2        
                    recordFile.Write(Space(27))                                       '27 altinno
                    recordFile.Write(voucher.Account.ToString.PadLeft(9).Substring(0, 9))      '26 alt no
                    recordFile.Write(voucher.Department.ToString("0").PadLeft(9).Substring(0, 9))    '13. Department

                    recordFile.WriteLine()
                End If
            End If
        Next

        recordFile.Close()

        Return FileName
    End Function

    ''' <summary>
    ''' Writes three fixed-width files in one pass: vouchers (VB_BILAG), receivables for
    ''' customer-account lines (VB_RESK) and customers (VB_KUNDE). postBusinessCode switches the
    ''' account and VAT encodings and chooses gross or net amounts. The returned list holds the
    ''' customer file first, but only if it received a record, then the voucher file, then the
    ''' receivables file.
    ''' </summary>
    Private Shared Function DuettToDisk(FileName As String, Vouchers As List(Of Voucher), postBusinessCode As Boolean) As List(Of String)
        Dim Setup As New Setup()
        ' ChangeExtension prepends a period when the new extension lacks one, so export.dat
        ' becomes export.-VB_RESK.txt. The same holds for the other two names.
        Dim ResultFileName As String = Path.ChangeExtension(FileName, "-VB_RESK.txt")
        Dim CustomerFileName As String = Path.ChangeExtension(FileName, "-VB_KUNDE.txt")

        FileName = Path.ChangeExtension(FileName, "-VB_BILAG.txt")
        Dim VoucherFile As New StreamWriter(FileName, False, Encoding.GetEncoding(1252))
        Dim ResultFile As New StreamWriter(ResultFileName, False, Encoding.GetEncoding(1252))
        ' All three writers are opened up front. The customer file is therefore created and
        ' overwritten even when no customer is written, and it is then left out of the result.
        Dim CustomerFile As New StreamWriter(CustomerFileName, False, Encoding.GetEncoding(1252))

        Dim CustomerExported As New List(Of Integer)
        Dim cultureInfo As New NumberFormatInfo()
        cultureInfo.NumberDecimalDigits = 2
        ' Here the decimal separator is a comma. With the "n" format and 2 digits, 1234.5
        ' becomes "1234,50" and -1234.5 becomes "-1234,50", with no grouping.
        cultureInfo.NumberDecimalSeparator = ","
        cultureInfo.NumberGroupSeparator = String.Empty
        cultureInfo.NegativeSign = "-"

        For Each voucher As Voucher In Vouchers
            ' The order of filters differs from the other layouts: zero amounts are always
            ' skipped, but negative VAT codes are skipped only when postBusinessCode is True.
            ' Without business codes, VAT code -1 lines are exported and handled specially
            ' below.
            If Not Math.Round(voucher.Amount, 2, System.MidpointRounding.AwayFromZero) = 0 Then
                If (Not postBusinessCode) OrElse (Not voucher.VatCode < 0) Then
                    ' Customers are written inside the voucher loop, so only customers with at
                    ' least one exported voucher appear, each once.
                    If Not voucher.Customer Is Nothing Then
                        If Not CustomerExported.Contains(voucher.Customer.CustomerNo) Then
                            CustomerExported.Add(voucher.Customer.CustomerNo)

                            ' The customer number is padded to 8 characters but not cut. The
                            ' text fields are cut with Left and then padded, giving exact
                            ' widths of 25, 25, 25 and 4.
                            CustomerFile.Write(voucher.Customer.CustomerNo.ToString.PadRight(8))
                            CustomerFile.Write(Left(voucher.Customer.Name, 25).PadRight(25))

                            CustomerFile.Write(Left(voucher.Customer.MailingAddress, 25).PadRight(25))
                            CustomerFile.Write(Left(voucher.Customer.MailingAddress2, 25).PadRight(25))
                            CustomerFile.Write(Left(voucher.Customer.MailingZip, 4).PadRight(4))
                            CustomerFile.Write(Space(11))
                            CustomerFile.Write(Space(11))
                            CustomerFile.Write(Left(voucher.Customer.Telephone, 20).PadRight(20))
                            ' Payment terms take the first digit of Months and the Days padded
                            ' or cut to 3 characters.
                            CustomerFile.Write(Left(voucher.Customer.PaymentTerm.Months.ToString, 1))
                            CustomerFile.Write(Left(voucher.Customer.PaymentTerm.Days.ToString.PadRight(3), 3))
                            CustomerFile.Write(" ")
                            CustomerFile.Write(" ")
                            CustomerFile.Write(Left(voucher.Customer.MailingCountry.Name.PadRight(25), 25))
                            CustomerFile.WriteLine()
                        End If
                    End If

                    ' The voucher number is left-aligned in 6 characters. Right keeps the last
                    ' six digits of a longer number, so 1234567 becomes "234567".
                    VoucherFile.Write(Right(voucher.VoucherNo.ToString.PadRight(6), 6))

                    ' Both branches fill the next 9 characters: customer lines with one of two
                    ' fixed codes, other lines with a 6-character account plus a 3-character
                    ' code. This keeps later columns aligned.
                    If voucher.AccountType = AccountTypeEnum.Customer Then
                        If postBusinessCode Then
                            VoucherFile.Write("1500.1199")
                        Else
                            VoucherFile.Write("1500  199")
                        End If

                        ' Each customer-account line also gets a receivables row. It holds the
                        ' voucher number, the account in 8 characters, K for a negative amount
                        ' or O otherwise, voucher and due dates as dd.MM.yy, the gross amount
                        ' in 12, the KID and name in 25 each, and 18 spaces.
                        ResultFile.Write(Right(voucher.VoucherNo.ToString.PadRight(6), 6))
                        ResultFile.Write(Left(voucher.Account.ToString.PadRight(8), 8))

                        If voucher.Amount < 0 Then 'CreditNote
                            ResultFile.Write("K")
                        Else
                            ResultFile.Write("O")
                        End If

                        ResultFile.Write(voucher.VoucherDate.ToString("dd.MM.yy"))
                        If voucher.DueDate.HasValue Then
                            ResultFile.Write(voucher.DueDate.Value.ToString("dd.MM.yy"))
                        Else
                            ' Eight spaces stand in for a missing due date, matching the
                            ' dd.MM.yy width.
                            ResultFile.Write("        ")
                        End If
                        ResultFile.Write(voucher.BrtoAmount.ToString("n", cultureInfo).PadLeft(12))
                        If Not voucher.KidCode Is Nothing Then
                            ResultFile.Write(Left(voucher.KidCode.PadRight(25), 25))
                        Else
                            ResultFile.Write(Space(25))
                        End If

                        If Not voucher.Customer Is Nothing Then
                            ResultFile.Write(Left(voucher.Customer.Name.PadRight(25), 25))
                        Else
                            ResultFile.Write(Space(25))
                        End If

                        ResultFile.Write(Space(6))
                        ResultFile.Write(Space(12))
                        ResultFile.WriteLine()
                    Else
                        If postBusinessCode Then
                            ' With business codes, an account above 9999 becomes its first
                            ' four digits, a point and its last digit, so 12345 becomes
                            ' "1234.5" and 123456 becomes "1234.6". Shorter accounts get ".1"
                            ' appended and are padded to 6, so 3000 becomes "3000.1".
                            If voucher.Account > 9999 Then
                                VoucherFile.Write(Left(voucher.Account.ToString, 4) & "." & Right(voucher.Account.ToString, 1))
                            Else
                                VoucherFile.Write(Left(((voucher.Account.ToString) & ".1").PadRight(6), 6))
                            End If
                        Else
                            VoucherFile.Write(Left((voucher.Account.ToString).PadRight(6), 6))
                        End If

                        ' The 3-character code is chosen in order: VAT code -1 first, then
                        ' cash-journal origin, then the sign of Amount.
                        If voucher.VatCode = -1 Then
                            VoucherFile.Write("197")
                        Else
                            If voucher.VoucherOrigin = VoucherOriginEnum.CashJournal Then
                                VoucherFile.Write("122")
                            Else
                                If voucher.Amount < 0 Then 'CreditNote
                                    VoucherFile.Write("123")
                                Else
                                    VoucherFile.Write("124")
                                End If
                            End If
                        End If

                    End If

                    ' Department and project are blanked when they are zero or the VAT code is
                    ' -1. Otherwise they are left-aligned and cut to 3 and 5 characters.
                    If voucher.Department = 0 OrElse voucher.VatCode = -1 Then
                        VoucherFile.Write("   ")
                    Else
                        VoucherFile.Write(Left(voucher.Department.ToString.PadRight(3), 3))
                    End If

                    If voucher.Project = 0 OrElse voucher.VatCode = -1 Then
                        VoucherFile.Write("     ")
                    Else
                        VoucherFile.Write(Left(voucher.Project.ToString.PadRight(5), 5))
                    End If

                    ' The 2-character VAT field is blank for customer and cash/bank/other
                    ' accounts, and for negative VAT codes.
                    If voucher.AccountType = AccountTypeEnum.Customer Or voucher.AccountType = AccountTypeEnum.CashBankOther Then
                        VoucherFile.Write("  ")
                    Else
                        If voucher.VatCode > 0 Then
                            If postBusinessCode Then
                                ' With no external code set, the VAT rate picks the code:
                                ' above 20 gives "3 " ("23" without business codes), 15 up to
                                ' 20 gives "6 " ("26"), and below 15 gives "8 " ("28"). So 25%
                                ' maps to "3 "/"23", and exactly 20% falls in the middle band.
                                If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode) Then
                                    If Cache(Of Vat).GetID(voucher.VatCode).Percentage > 20D Then
                                        VoucherFile.Write("3 ")
                                    ElseIf Cache(Of Vat).GetID(voucher.VatCode).Percentage >= 15D Then
                                        VoucherFile.Write("6 ")
                                    Else
                                        VoucherFile.Write("8 ")
                                    End If
                                Else
                                    ' A set external code is used in both modes, padded or cut
                                    ' to 2 characters.
                                    VoucherFile.Write(Left(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode.PadRight(2), 2))
                                End If
                            Else
                                If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode) Then
                                    If Cache(Of Vat).GetID(voucher.VatCode).Percentage > 20D Then
                                        VoucherFile.Write("23")
                                    ElseIf Cache(Of Vat).GetID(voucher.VatCode).Percentage >= 15D Then
                                        VoucherFile.Write("26")
                                    Else
                                        VoucherFile.Write("28")
                                    End If
                                Else
                                    VoucherFile.Write(Left(Cache(Of Vat).GetID(voucher.VatCode).ExternalVatCode.PadRight(2), 2))
                                End If

                            End If
                        ElseIf voucher.VatCode = 0 Then
                            ' For VAT code 0, FreeVatCode wins. Otherwise accounts below 3000
                            ' get "10" and all others get "4 ".
                            If (voucher.FreeVatCode <> String.Empty) Then
                                VoucherFile.Write(voucher.FreeVatCode.PadRight(2).Substring(0, 2))
                            Else
                                If voucher.Account < 3000 Then
                                    VoucherFile.Write("10")
                                Else
                                    VoucherFile.Write("4 ")
                                End If
                            End If
                        Else
                            VoucherFile.Write("  ")
                        End If
                    End If
                    VoucherFile.Write(voucher.VoucherDate.ToString("dd.MM.yy"))
                    ' The amount is the gross value when postBusinessCode is True and the net
                    ' Amount otherwise, right-aligned in 12 with a comma decimal separator.
                    If postBusinessCode Then
                        VoucherFile.Write(voucher.BrtoAmount.ToString("n", cultureInfo).PadLeft(12))
                    Else
                        VoucherFile.Write(voucher.Amount.ToString("n", cultureInfo).PadLeft(12))
                    End If
                    VoucherFile.WriteLine()
                End If
            End If
        Next

        ' Closing flushes each writer. All three close before the result list is built, so the
        ' files are complete when the caller receives their names.
        VoucherFile.Close()
        CustomerFile.Close()
        ResultFile.Close()

        Dim Result As List(Of String) = New List(Of String)()
        ' CustomerExported doubles as the signal that the customer file has content.
        If CustomerExported.Count > 0 Then
            Result.Add(CustomerFileName)
        End If
        Result.Add(FileName)
        Result.Add(ResultFileName)
        Return Result
    End Function

#End Region

End Class
