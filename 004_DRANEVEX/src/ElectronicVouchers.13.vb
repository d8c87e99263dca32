' Writes lists of vouchers to text files in several accounting-import layouts: quoted
' comma-separated journal lines, a comma-separated customer file plus a matching transaction file,
' one comma-separated file holding customer rows followed by ledger rows, and fixed-width records.
' Each writer opens a StreamWriter in code page 1252 that overwrites any existing file, writes one
' line per kept voucher, closes the writer and returns the path it wrote. Every voucher-line loop
' skips vouchers whose Amount rounds to 0.00. Writers that need voucher type codes read them from
' a new Setup instance. VAT ids above zero are turned into the cached Vat entry's ExternalVatCode,
' with a per-format literal as fallback.
Imports System.IO
Imports System.Text
Imports DRANEVEX.ElectronicVouchers.Structures
Imports C1.C1Zip
Imports PELLANOR
Imports System.Globalization
Imports System.Threading
Imports JSC.Voucher
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports System.Net.Http

Partial Public Class ElectronicVouchers

#Region "Functions"

#Region "ToDisk"
    'Hovedfunksjon som kaller funksjoner som skriver til disk
    Private Shared Function AvendoToDisk(FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        ' Builds one journal line per voucher in a .jou file and returns that path. Columns are
        ' fixed by position, so adding or dropping any Write of a separator shifts every later
        ' column. The Setup instance supplies the voucher type codes.
        Dim s As New Setup
        ' ChangeExtension replaces any extension the caller gave, so "jan.txt" becomes "jan.jou";
        ' a name without an extension just gets ".jou" added.
        FileName = System.IO.Path.ChangeExtension(FileName, ".jou")
        ' Append is False, so an existing file is truncated. Code page 1252 stores the Norwegian
        ' letters æ, ø and å as single bytes.
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        ' Counter numbers only the lines that are written. It is raised at the end of each written
        ' line in both customer branches, so a skipped zero-amount voucher does not use up a
        ' number, and the first written line gets 1.
        Dim Counter As Integer = 1
        'Kjører loop gjennom alle vouchers.
        For Each v As Voucher In Vouchers
            ' Rounding to two decimals with AwayFromZero comes first. An amount of 0.004 counts as
            ' zero and is skipped, while 0.005 rounds to 0.01 and is written.
            If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                'Amount er 0 (grid viser 0.00), ikke ta med denne voucheren.
                Continue For
            End If
            '1
            '"999999999"
            sw.Write("""" & UBL.GetOnlyDigits(s.CompanyNo) & """")
            sw.Write(",")

            '2 (Bilagstype - 1=Faktura,2=Betaling,3=DirekteBetaling,4=Purring,5=Fri,6=Valuta, 7=fritekst,8=Rente
            If v.AccountType = AccountTypeEnum.Customer Then
                ' Customer vouchers take the credit-note type when Amount is negative and the
                ' invoice type otherwise. All other account types take the general type. In all
                ' three cases an empty setup value falls back to the literal 97.
                If v.Amount < 0 Then
                    If s.VoucherTypeCreditNote = String.Empty Then
                        sw.Write(97)
                    Else
                        sw.Write(s.VoucherTypeCreditNote)
                    End If
                Else
                    If s.VoucherTypeInvoice = String.Empty Then
                        sw.Write(97)
                    Else
                        sw.Write(s.VoucherTypeInvoice)
                    End If
                End If
            Else
                If s.VoucherTypeGeneral = String.Empty Then
                    sw.Write(97)
                Else
                    sw.Write(s.VoucherTypeGeneral)
                End If
            End If
            sw.Write(",")

            '3
            '"11.04.2007"
            sw.Write(v.VoucherDate.ToString("dd.MM.yyyy"))
            sw.Write(",")

            '"1"
            sw.Write(v.VoucherNo)
            sw.Write(",")

            '"11.04.2007"
            sw.Write(v.VoucherDate.ToString("dd.MM.yyyy"))
            sw.Write(",")

            ' Customer vouchers get the literal 10013 when negative and 10012 otherwise. For other
            ' account types only the separator is written, so the column stays empty.
            If v.AccountType = AccountTypeEnum.Customer Then
                If v.Amount < 0 Then
                    sw.Write("10013")
                Else
                    sw.Write("10012")
                End If
            End If
            sw.Write(",")

            '"Beskrivelse…”
            sw.Write("""" & v.Description & """")
            sw.Write(",")

            '"1"
            'avd
            sw.Write(""""c)
            ' A department of 0 is written as an empty quoted string "" rather than "0". Any other
            ' value, for example 12, becomes "12".
            If v.Department <> 0 Then
                sw.Write(v.Department)
            End If
            sw.Write(""""c)
            sw.Write(",")

            '"1"
            'prosjekt
            sw.Write(""""c)
            ' Same rule as the department: project 0 becomes "" and any other project number is
            ' quoted.
            If v.Project <> 0 Then
                sw.Write(v.Project)
            End If
            sw.Write(""""c)
            sw.Write(",")

            'debity
            If v.Debit <> 0 Then
                ' A non-zero Debit is written quoted, followed by a flag column: 2 for customer
                ' vouchers and 1 otherwise. A Debit of 0 gives an empty quoted field and flag 0,
                ' so both branches produce two columns.
                sw.Write("""" & v.Debit & """")
                sw.Write(",")
                If v.AccountType = AccountTypeEnum.Customer Then
                    '"2"
                    sw.Write("2")
                Else

                    '"1"
                    sw.Write("1")
                End If
            Else
                '""
                sw.Write("""""")
                '0
                sw.Write(",0")
            End If

            sw.Write(",")

            'crediti
            If v.Credit <> 0 Then
                ' Credit follows the same two-column rule as Debit: a quoted value plus a 2 or 1
                ' flag, or "" and 0 when Credit is 0.
                sw.Write("""" & v.Credit & """")
                sw.Write(",")
                If v.AccountType = AccountTypeEnum.Customer Then
                    '"2"
                    sw.Write("2")
                Else
                    '"1"
                    sw.Write("1")
                End If
            Else
                '""
                sw.Write("""""")
                '0
                sw.Write(",0")
            End If

            sw.Write(",")

            'VAT-code (SalesVatIndicatorCodeEnum)
            Select Case v.VatCode
                ' This VAT column only marks whether VAT applies. Codes -1 and 0 give 0 and any
                ' other code gives 1. The actual external code goes in the later invoice-line VAT
                ' column.
                Case -1
                    sw.Write(0)
                Case 0  'Ingen merverdiavgift
                    sw.Write(0)
                Case Else
                    sw.Write(1) 'Do not care, Visma will set propper vat-kode based on CoA and Account.
            End Select
            sw.Write(",")

            'Valuta
            Dim OriginalForeignCurrentValue As String
            ' The format info sets "." as the decimal separator, no group separator and two
            ' decimals for the "n" format. So 1234.5 is written as 1234.50 whatever the machine
            ' culture. A new instance is built for every voucher.
            Dim nfi As New System.Globalization.NumberFormatInfo
            nfi.NumberDecimalDigits = 2
            nfi.NumberDecimalSeparator = "."
            nfi.NumberGroupSeparator = String.Empty
            nfi.NegativeSign = "-"

            ' The voucher's currency value is looked up here. When no Currency is returned, the
            ' code, rate and amount columns are each written as 0.
            Dim Cu As Currency = GetCurrency(v.Currency)

            If Cu Is Nothing Then
                sw.Write(0)
                sw.Write(",")
                sw.Write(0)
                sw.Write(",")
                sw.Write(0)
            Else
                OriginalForeignCurrentValue = Cu.AccountingCurrencyCode
                sw.Write(OriginalForeignCurrentValue)
                sw.Write(",")
                If v.CurrencyAmount <> 0 Then
                    ' The rate is Amount / CurrencyAmount. For example, 1000 / 100 gives 10,
                    ' written as 10.00; the "n" format rounds to two decimals, so 8.93845 becomes
                    ' 8.94. A CurrencyAmount of 0 writes 0 and no division is made.
                    Dim calcExchangeRate As Decimal = v.Amount / v.CurrencyAmount  '2 decimaler
                    sw.Write(calcExchangeRate.ToString("n", nfi))
                Else
                    sw.Write(0)
                End If
                sw.Write(",")
                ' This column uses AccountingCurrencyAmount, while the rate above is computed from
                ' CurrencyAmount.
                sw.Write(v.AccountingCurrencyAmount.ToString("n", nfi))
            End If
            sw.Write(",")

            'Beløp i fortegnskronar
            sw.Write(v.AccountingAmount.ToString("n", nfi))
            sw.Write(",")

            '0
            sw.Write(0)
            sw.Write(",")

            'Forfall
            If v.DueDate.HasValue Then
                ' A missing DueDate leaves the due-date column empty but still writes its
                ' separator.
                sw.Write(v.DueDate.Value.ToString("dd.MM.yyyy"))
            End If
            sw.Write(",")

            '0
            sw.Write(0)
            sw.Write(",")

            '0
            sw.Write(0)
            sw.Write(",")

            'Kid
            sw.Write("""" & v.KidCode & """")
            sw.Write(",")

            'VatCode for invoicelines 
            Select Case v.VatCode
                ' Second VAT column. -1 gives "1". 0 uses FreeVatCode when set, else "1". Any
                ' other id looks up the cached Vat entry and uses its ExternalVatCode, falling
                ' back to "1" when that is empty.
                Case -1
                    sw.Write("1")
                Case 0  'Ingen merverdiavgift
                    If v.FreeVatCode <> String.Empty Then
                        sw.Write(v.FreeVatCode)
                    Else
                        sw.Write("1")
                    End If
                Case Else
                    If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                        sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
                    Else
                        sw.Write("1")
                    End If
            End Select
            sw.Write(",")

            'Kontonummer – faktura kunde
            If v.AccountType = AccountTypeEnum.Customer Then
                ' Only customer vouchers carry their account number here, quoted. Other account
                ' types get "".
                sw.Write("""" & v.Account & """")
            Else
                sw.Write("""""")
            End If
            sw.Write(",")

            '0
            sw.Write(0)
            sw.Write(",")

            ' Without a customer, the remaining columns get fixed placeholders: 0 for numeric
            ' fields and "" for text. This gives the same column count as the customer branch.
            ' Both branches end with the credit-note flag and the running Counter.
            If v.Customer Is Nothing Then
                sw.Write("""""")                      'Kundenummer
                sw.Write(",")
                sw.Write(0)                           'Kundeområde
                sw.Write(",")
                sw.Write("""""")                      'Navn
                sw.Write(",")
                sw.Write("""""")                      'Adresse 1
                sw.Write(",")
                sw.Write("""""")                      'Adresse 2
                sw.Write(",")
                sw.Write("""""")                      'Postnr
                sw.Write(",")
                sw.Write("""""")                      'Poststed
                sw.Write(",")
                sw.Write(0)                           'Landskode
                sw.Write(",")
                sw.Write("""""")                      'Kontaktperson
                sw.Write(",")
                sw.Write("""""")                      'Telefon
                sw.Write(",")
                sw.Write("""""")                      'Fax
                sw.Write(",")
                sw.Write("""""")                      'Alternativt navn
                sw.Write(",")
                sw.Write("""""")                      'Navn på annen faktura
                sw.Write(",")
                sw.Write("""""")                      'Adresse 1 på annen faktura
                sw.Write(",")
                sw.Write(99999999)                    'Postboksnr på annen faktura
                sw.Write(",")
                sw.Write("""""")                      'Poststed på annen faktura
                sw.Write(",")
                sw.Write("""""")                      'Landskode på annen faktura
                sw.Write(",")
                sw.Write("""""")                      'Vilkårskode på annen faktura
                sw.Write(",")
                sw.Write("""""")                      'Kontakt konto person på annen faktura
                sw.Write(",")
                sw.Write("""""")                      'Telefon på annen faktura
                sw.Write(",")
                sw.Write(0)                           'Gebyr
                sw.Write(",")
                sw.Write(0)                           'Renteprosent
                sw.Write(",")
                sw.Write(0)                           'Beløp i fortegnsvaluta
                sw.Write(",")
                sw.Write(0)                           'Valutakurs
                sw.Write(",")
                sw.Write(0)                           'Momssats
                sw.Write(",")
                sw.Write("""""")                      'Avdelingskode
                sw.Write(",")
                sw.Write(0)                           'Oppkrevingsstatus
                sw.Write(",")
                sw.Write(0)                           'Oppkrevingsstatus-tekst
                sw.Write(",")
                sw.Write(0)                           'Oppkrevingsdato
                sw.Write(",")
                sw.Write(0)                           'Betalingsbetingelse
                sw.Write(",")
                ' The credit-note flag is 1 only for customer vouchers with a negative Amount,
                ' otherwise 0. The same rule is repeated in the customer branch below.
                If v.AccountType = AccountTypeEnum.Customer Then
                    If v.Amount < 0 Then
                        sw.Write(1)                       'Kreditnota
                    Else
                        sw.Write(0)                       'Kreditnota
                    End If
                Else
                    sw.Write(0)                       'Kreditnota
                End If
                sw.Write(",")
                ' Counter is the last column of the line and is then raised for the next written
                ' line.
                sw.Write(Counter)
                Counter += 1
            Else
                ' Customer text fields are written between quotes exactly as stored. Name is
                ' written twice, as name and as alternative name.
                sw.Write("""" & v.Customer.CustomerNo & """")      'Kundenummer
                sw.Write(",")
                sw.Write(0)                           'Kundeområde
                sw.Write(",")
                sw.Write("""" & v.Customer.Name & """")            'Navn
                sw.Write(",")
                sw.Write("""" & v.Customer.MailingAddress & """")    'Adresse 1
                sw.Write(",")
                sw.Write("""" & v.Customer.MailingAddress2 & """")    'Adresse 2
                sw.Write(",")

                sw.Write("""" & v.Customer.MailingZip & """")    'Postnr
                sw.Write(",")
                sw.Write("""" & v.Customer.MailingCity & """")    'Poststed
                sw.Write(",")
                sw.Write(0)    'Landskode
                sw.Write(",")
                sw.Write("""" & v.Customer.Contact & """")    'Kontaktperson
                sw.Write(",")
                sw.Write("""" & v.Customer.Telephone & """")    'Telefon
                sw.Write(",")
                sw.Write("""" & v.Customer.Telefax & """")    'Fax
                sw.Write(",")
                sw.Write("""" & v.Customer.Name & """")            'Alternativt navn
                sw.Write(",")
                sw.Write("""""")  'Navn på annen faktura
                sw.Write(",")
                sw.Write("""""")  'Adresse 1 på annen faktura
                sw.Write(",")
                sw.Write(99999999)  'Postnr på annen faktura
                sw.Write(",")
                sw.Write("""""")  'Poststed på annen faktura
                sw.Write(",")
                sw.Write("""""")  'Landskode på annen faktura
                sw.Write(",")
                sw.Write("""""")  'Vilkårskode på annen faktura
                sw.Write(",")
                sw.Write("""""")  'Kontakt konto person på annen faktura
                sw.Write(",")
                sw.Write("""""")  'Telefon på annen faktura
                sw.Write(",")
                sw.Write(0)                           'Gebyr
                sw.Write(",")
                sw.Write(0)                           'Renteprosent
                sw.Write(",")
                sw.Write(0)                           'Beløp i fortegnsvaluta
                sw.Write(",")
                sw.Write(0)                           'Valutakurs
                sw.Write(",")
                sw.Write(0)                           'Momssats
                sw.Write(",")
                sw.Write("""""")                      'Avdelingskode
                sw.Write(",")
                sw.Write(0)                           'Oppkrevingsstatus
                sw.Write(",")
                sw.Write(0)                           'Oppkrevingsstatus-tekst
                sw.Write(",")
                sw.Write(0)                           'Oppkrevingsdato
                sw.Write(",")
                sw.Write(0)                           'Betalingsbetingelse
                sw.Write(",")
                If v.AccountType = AccountTypeEnum.Customer Then
                    If v.Amount < 0 Then
                        sw.Write(1)                       'Kreditnota
                    Else
                        sw.Write(0)                       'Kreditnota
                    End If
                Else
                    sw.Write(0)                       'Kreditnota
                End If
                sw.Write(",")
                sw.Write(Counter)
                Counter += 1
            End If


            ' WriteLine ends the record. Every Write above added to the same physical line.
            sw.WriteLine()


        Next

        ' Closing flushes the buffered output, so the file on disk is complete only after this
        ' call. The returned name carries the new extension.
        sw.Close()
        Return FileName

    End Function

    ''' <summary>
    ''' Writes one customer row for every voucher that has a customer. A customer linked to several
    ''' vouchers gets several identical rows. Returns the path only when at least one row was
    ''' written, otherwise Nothing, although the file is created either way.
    ''' </summary>
    Private Shared Function BASCustomersToDisk(FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        ' ChangeExtension adds a period before "Cus.txt", so "jan.txt" becomes "jan.Cus.txt".
        FileName = System.IO.Path.ChangeExtension(FileName, "Cus.txt")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' ok starts False and is set on the first customer row. It alone decides between returning
        ' the path and returning Nothing.
        Dim ok As Boolean

        'Kjører loop gjennom alle vouchers.
        For Each v As Voucher In Vouchers

            If v.Customer IsNot Nothing Then
                ok = True
                ' Each row starts with 0, a quoted K and the unquoted customer number. Quoted
                ' fields are built by writing a closing quote, comma and opening quote together,
                ' so each value written between them lands inside quotes.
                sw.Write(0)
                sw.Write(",")
                sw.Write("""K""")
                sw.Write(",")
                sw.Write(v.Customer.CustomerNo)
                sw.Write(",""")
                ' Writing an empty string between the quote pairs keeps an empty quoted column in
                ' its place.
                sw.Write("")
                sw.Write(""",""")
                sw.Write(v.Customer.Name)
                sw.Write(""",""")
                sw.Write(v.Customer.MailingAddress)
                sw.Write(""",""")
                sw.Write(v.Customer.MailingAddress2)
                sw.Write(""",""")
                ' Zip and city share one column joined by a space, for example zip "1234" and city
                ' "Town" give "1234 Town".
                sw.Write(v.Customer.MailingZip & " " & v.Customer.MailingCity)
                sw.Write(""",""")
                sw.Write("")
                sw.Write(""",")

                sw.Write(0)
                sw.Write(",""")
                ' The currency code comes from the customer's own Currency, not from the voucher's
                ' currency.
                sw.Write(v.Customer.Currency.AccountingCurrencyCode)  'eksempel: NOK
                sw.Write(""",")

                sw.Write(0)
                sw.Write(",")

                sw.Write(0)
                sw.Write(",""")
                sw.Write(v.Customer.Telephone)
                sw.Write(""",""")
                sw.Write(v.Customer.Telefax)
                sw.Write(""",""")
                ' CompanyNo fills two consecutive columns.
                sw.Write(v.Customer.CompanyNo)
                sw.Write(""",""")
                sw.Write(v.Customer.CompanyNo)
                sw.Write(""",""")
                sw.Write(v.Customer.Email)
                sw.Write("""")


                sw.WriteLine()
            End If


        Next

        sw.Close()
        ' Nothing tells the caller that no customer rows were written.
        If ok Then
            Return FileName
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes one comma-separated transaction row per voucher. Each row has a quoted T marker, a
    ''' running row number, a debit side and a credit side (each with department, VAT code and
    ''' project), the due date, the currency amount, code and rate, and the KID. Returns the .txt
    ''' path.
    ''' </summary>
    Private Shared Function BASVouchersToDisk(FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        Dim s As New Setup
        FileName = System.IO.Path.ChangeExtension(FileName, ".txt")

        ' Called once, before any currency lookups in the loop.
        RefreshCurrencies()
        Dim numberFormat As New NumberFormatInfo()
        numberFormat.NumberDecimalDigits = 2
        numberFormat.NumberDecimalSeparator = "."
        numberFormat.NumberGroupSeparator = String.Empty
        numberFormat.NegativeSign = "-"
        ' radnr is raised only after both skip checks, so the first written row is 1 even when
        ' earlier vouchers were skipped.
        Dim radnr As Integer = 0
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        'Kjører loop gjennom alle vouchers.
        For Each v As Voucher In Vouchers

            ' Negative VAT ids skip the voucher entirely, whereas the .jou writer keeps them and
            ' writes their own column values.
            If v.VatCode < 0 Then
                Continue For
            End If

            If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                'Amount er 0 (grid viser 0.00), ikke ta med denne voucheren.
                Continue For
            End If
            radnr += 1
            ' 0
            sw.Write("""")
            sw.Write("T")
            sw.Write(""",")

            '0
            sw.Write(0)
            sw.Write(",")

            '0
            sw.Write(0)
            sw.Write(",")

            '1
            sw.Write(radnr)
            sw.Write(",")

            '010207
            sw.Write(v.VoucherDate.ToString("ddMMyy"))
            sw.Write(",")

            '1
            sw.Write(v.VoucherNo)
            sw.Write(",")

            '1
            If v.AccountType = AccountTypeEnum.Customer Then
                ' The voucher type is chosen as in the .jou writer: credit note, invoice or
                ' general. Here any setup value that IsNumeric rejects, including an empty one,
                ' becomes 0.
                If v.Amount < 0 Then
                    'Innbetaling(kreditnota)... 
                    If IsNumeric(s.VoucherTypeCreditNote) Then
                        sw.Write(s.VoucherTypeCreditNote)
                    Else
                        sw.Write(0)
                    End If
                Else
                    If IsNumeric(s.VoucherTypeInvoice) Then
                        sw.Write(s.VoucherTypeInvoice)
                    Else
                        sw.Write(0)
                    End If
                End If
            Else
                If IsNumeric(s.VoucherTypeGeneral) Then
                    sw.Write(s.VoucherTypeGeneral)
                Else
                    sw.Write(0)
                End If
            End If
            ' The ," written here closes the numeric column and opens the quoted description.
            sw.Write(",""")

            '1
            sw.Write(v.Description)
            sw.Write(""",")

            '3503,12
            sw.Write(v.AccountingBrtoAmount.ToString("n", numberFormat))
            sw.Write(",")

            '3000
            sw.Write(v.Debit)
            ' The debit side continues with a literal 0, the department, one empty quoted field
            ' and the quoted debit-side VAT code.
            sw.Write(",")

            '3000
            sw.Write(0)
            sw.Write(",")

            '1
            sw.Write(v.Department)
            sw.Write(",""")

            '"" Max 10 tegn
            sw.Write(""",""")

            '51010 MVA-kode Tillatt tegn 0 .. 9

            If v.VatCode = 0 Then

                ' Debit-side VAT. Code 0 uses FreeVatCode or "0". Any positive id uses the cached
                ' ExternalVatCode, falling back to "3".
                If v.FreeVatCode <> String.Empty Then
                    sw.Write(v.FreeVatCode)
                Else
                    sw.Write("0")

                End If

            Else
                If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                    sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
                Else
                    sw.Write("3")
                End If
            End If

            ' The project follows unquoted, then two empty quoted fields end the debit side.
            sw.Write(""",")

            '0 
            sw.Write(v.Project)
            sw.Write(",""")
            '""
            sw.Write(""",""")
            '""

            sw.Write(""",")

            '0
            sw.Write(0)
            sw.Write(",")

            '3000
            sw.Write(v.Credit)
            ' The credit side repeats the debit layout with Credit in place of Debit.
            sw.Write(",")

            '0
            sw.Write(0)
            sw.Write(",")

            '1
            sw.Write(v.Department)
            sw.Write(",""")

            '51010
            If v.VatCode = 0 Then
                ' Credit-side VAT differs from the debit side: code 0 always writes "0" and
                ' FreeVatCode is not used.
                sw.Write("0")
            Else
                If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                    sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
                Else
                    sw.Write("3")
                End If
            End If
            sw.Write(""",")

            '0
            sw.Write(v.Project)
            sw.Write(",""")

            '""
            sw.Write(""",""")
            '""
            sw.Write(""",")

            '0
            sw.Write(0)
            sw.Write(",")

            ' A fixed 0.00 amount column, followed by an empty quoted field.
            sw.Write("0.00")


            sw.Write(",""")

            '""
            sw.Write(""",")

            ' The due date is written as ddMMyy (two-digit day, month and year). Without a due
            ' date a bare 0 is written.
            If v.DueDate.HasValue Then
                sw.Write(v.DueDate.Value.ToString("ddMMyy"))
            Else
                sw.Write(0)
            End If

            sw.Write(",")
            sw.Write("0.00")

            sw.Write(",")
            '0
            sw.Write(0)
            sw.Write(",""")
            ' "" beløp i fremed, mva i fremed valuta
            '3728,08 valuta,
            sw.Write(""",")
            ' The currency amount uses the same two-decimal, dot-separated format as the gross
            ' amount.
            sw.Write(v.AccountingCurrencyAmount.ToString("n", numberFormat))
            '"E24"
            sw.Write(",""")
            ' The currency code is written between quotes.
            sw.Write(GetAccountingCurrencyCode(v.Currency))
            sw.Write(""",")


            '8,93845	valutakurs
            Dim cu As Currency
            cu = GetCurrency(v.Currency)
            If cu IsNot Nothing Then
                ' The rate is Amount / CurrencyAmount × ExchangeUnit with five decimals. For
                ' example, 893.85 / 100 × 1 gives 8.93850, and with ExchangeUnit 100 it gives
                ' 893.85000. An unknown currency writes 0.00000.
                sw.Write((v.Amount / v.CurrencyAmount * cu.ExchangeUnit).ToString("0.00000", numberFormat))
            Else
                sw.Write("0.00000")
            End If

            sw.Write(",""")

            '""
            sw.Write(""",")
            '0
            sw.Write(0)
            sw.Write(",""")
            '""
            sw.Write(""",""")
            '""
            sw.Write(""",""")
            '""
            sw.Write(v.KidCode)
            ' Writes the KID's closing quote, a comma and an empty quoted field "" as the last
            ' column.
            sw.Write(""",""""")
            sw.WriteLine()


        Next

        sw.Close()
        Return FileName

    End Function

    ''' <summary>
    ''' Writes one file under the exact name given, with no extension change. It holds first one
    ''' code-30 row per distinct customer number, then one code-60 ledger row per kept voucher.
    ''' Fields are not quoted, so commas in text are replaced by periods to keep the column count
    ''' fixed.
    ''' </summary>
    Private Shared Function UniMicroToDisk(FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        Dim s As New Setup
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim numberFormat As New NumberFormatInfo()
        numberFormat.NumberDecimalDigits = 2
        numberFormat.NumberDecimalSeparator = "."
        numberFormat.NumberGroupSeparator = String.Empty
        numberFormat.NegativeSign = "-"
        RefreshCurrencies()

        ' v is declared once and reused by both loops.
        Dim v As Voucher
        'Denne brukes til å sjekke om en kundenummer allerede er tagd til fil, vi skriver kun én kunde
        'til destinasjonslogg for hver kunde, selv om den finnes i flere transaksjonslinjer
        Dim CustomerNos As New List(Of Integer)

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Skrive kundetransaksjoner
        For Each v In Vouchers
            If v.Customer Is Nothing Then
                Continue For
            End If
            If CustomerNos.Contains(v.Customer.CustomerNo) Then
                Continue For
            End If
            CustomerNos.Add(v.Customer.CustomerNo)
            'Kode for kundetransaksjon
            sw.Write("30")
            sw.Write(",")
            'v.Customer.Number
            sw.Write(v.Customer.CustomerNo)
            sw.Write(",")
            'Navn
            sw.Write(v.Customer.Name.Replace(",", "."))
            sw.Write(",")
            'Adresse 1
            sw.Write(v.Customer.MailingAddress.Replace(",", "."))
            sw.Write(",")
            'Adresse 2
            sw.Write(v.Customer.MailingAddress2.Replace(",", "."))
            sw.Write(",")
            'Postnummer
            sw.Write(v.Customer.MailingZip.Replace(",", "."))
            sw.Write(",")
            'Postboks
            sw.Write(v.Customer.MailingCity.Replace(",", "."))
            ' Each bare Write(",") skips one column, leaving it empty.
            sw.Write(",")
            'E-post
            sw.Write(",")
            'Beløpsgrense
            sw.Write(",")
            'Rabatt
            sw.Write(",")
            'Prisnivå
            sw.Write(",")
            'Vilkårskode
            sw.Write(",")
            'Avd.kode 
            sw.Write(",")
            'Telefonnummer
            sw.Write(v.Customer.Telephone.Replace(",", "."))
            sw.Write(",")
            'Telefaks
            sw.Write(v.Customer.Telefax.Replace(",", "."))
            sw.Write(",")
            'Fakturagebyr
            sw.Write(",")
            'Søkenavn
            sw.Write(",")
            'Fast kid
            sw.Write(",")
            'Kredittgrense
            sw.Write(v.Customer.Telefax.Replace(",", "."))
            sw.Write(",")
            'URL
            sw.Write(v.Customer.CompanyNo.Replace(",", "."))
            sw.Write(",")
            'Fritekst
            sw.Write(",")
            'Land
            sw.Write(v.Customer.MailingCountry.Name.Replace(",", "."))
            sw.Write(",")
            'valuta
            sw.Write(v.Customer.Currency.ISO.Replace(",", "."))
            sw.WriteLine()
        Next

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Skriv regnskapstransaksjoner
        For Each v In Vouchers
            ' Same skip rules as the BAS transaction writer: negative VAT ids and amounts that
            ' round to 0.00.
            If v.VatCode < 0 Then
                Continue For
            End If

            If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                'Amount er 0 (grid viser 0.00), ikke ta med denne voucheren.
                Continue For
            End If
            ' Record code 60 starts each ledger row.
            sw.Write("60")
            sw.Write(",")
            'Bilagsnummer
            sw.Write(v.VoucherNo)
            sw.Write(",")
            'Bilagsdato
            sw.Write(v.VoucherDate.ToString("ddMMyy"))
            sw.Write(",")
            'Konto
            sw.Write(v.Account)
            sw.Write(",")
            'Avdeling
            sw.Write(v.Department)
            sw.Write(",")
            'Prosjekt
            sw.Write(v.Project)
            sw.Write(",")
            'Mvakode
            If v.VatCode = 0 Then
                If v.AccountType = AccountTypeEnum.Sales Then
                    If v.FreeVatCode <> String.Empty Then
                        sw.Write(v.FreeVatCode.Replace(",", "."))
                    Else
                        sw.Write("5")
                    End If
                Else
                    sw.Write("0")
                End If
            Else
                If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                    sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.Replace(",", "."))
                Else
                    sw.Write("3")
                End If
            End If
            sw.Write(",")
            'Tekst
            sw.Write(v.Description.Replace(",", "."))
            sw.Write(",")
            'Brutobeløp
            sw.Write(v.BrtoAmount.ToString("n", numberFormat))
            sw.Write(",")
            'Fri kode
            sw.Write(",")
            'Ordresjekknummer
            sw.Write(",")
            'Rabatt
            sw.Write(",")
            'Mengde
            sw.Write(",")
            'Gebyr
            sw.Write(",")
            'Periode
            sw.Write(v.VoucherDate.Month)
            sw.Write(",")
            'Fakturanummer
            If v.AccountType = AccountTypeEnum.Customer Then
                ' The invoice number column repeats VoucherNo, and only for customer vouchers.
                sw.Write(v.VoucherNo)
            End If
            sw.Write(",")
            'Dato 2
            If v.DueDate.HasValue Then
                sw.Write(v.DueDate.Value.ToString("ddMMyy"))
            End If
            sw.Write(",")
            'Valuta
            If v.CurrencyAmount <> 0 Then
                sw.Write(GetAccountingCurrencyCode(v.Currency).Replace(",", "."))
                sw.Write(",")
                sw.Write(v.CurrencyAmount.ToString("n", numberFormat))
            Else
                sw.Write(",")
            End If
            sw.Write(",")
            'Formål
            sw.Write(v.AcObject)
            sw.Write(",")
            sw.WriteLine()
        Next
        ' The file is complete only after Close flushes it.
        sw.Close()
        Return FileName

    End Function

    ''' <summary>
    ''' Writes fixed-width records with no separators. Each field's width comes from format strings,
    ''' padding or Substring, so a change in any width shifts every field after it. Returns the .txt
    ''' path.
    ''' </summary>
    Private Shared Function ScenarioVouchersToDisk(FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        Dim s As New Setup
        FileName = System.IO.Path.ChangeExtension(FileName, ".txt")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' Called once, before any currency lookups in the loop.
        RefreshCurrencies()

        'Kjører loop gjennom alle vouchers.
        For Each v As Voucher In Vouchers

            If v.VatCode < 0 Then
                Continue For
            End If

            If Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                'Amount er 0 (grid viser 0.00), ikke ta med denne voucheren.
                Continue For
            End If

            '00000 Aktuelt bilag/etterfølgende 4
            sw.Write("00000")
            '0
            sw.Write(v.VoucherDate.Year.ToString("0000"))
            '01
            sw.Write(v.VoucherDate.Month.ToString("00"))
            '1
            sw.Write(v.VoucherNo.ToString("00000000"))

            '20070401
            sw.Write(v.VoucherDate.ToString("yyyyMMdd"))
            'Forfall eller betalt
            If v.DueDate.HasValue Then
                ' The record opens with 00000, a 4-digit year, a 2-digit month, the voucher number
                ' as 8 digits and the voucher date as yyyyMMdd. This due date follows, or 00000000
                ' when it is missing.
                sw.Write(v.DueDate.Value.ToString("yyyyMMdd"))
            Else
                sw.Write("00000000")
            End If

            '1500
            If v.AccountType = AccountTypeEnum.Customer Then
                ' For customer vouchers, the sign of Amount decides the order of the two blocks.
                ' Negative amounts write the zero-filled VAT and option block first and the
                ' customer-account block second, while positive amounts reverse that order.
                If v.Amount < 0 Then
                    sw.Write("00000000")                    'Belop for mva.
                    sw.Write("000000000000")                'Konto for mva-belop.
                    sw.Write("0")                           'Timer (O-9)/Valuta/Vakt.
                    sw.Write("          ")                  'Opsjonsvalori. forfallsdato.
                    sw.Write("          ")                  'Opsjonsvalori. strykpris.
                    sw.Write("          ")                  'Opsjonsvalori. antall kontrakter.
                    sw.Write("          ")                  'Opsjonsvalori. spesifikasjon.
                    sw.Write("00001500")                    'Kundekonto. Kjønn (x=‘00001500’).
                    ' The account is zero-padded to 12 digits, so 1500 becomes 000000001500.
                    sw.Write(v.Account.ToString("000000000000")) 'Kundekonto. Nummer.
                    sw.Write("0")                           'Kundekonto. Transaksjonstype (O-3).
                    ' Department, project and AcObject are each left-aligned in 10 characters by
                    ' PadRight.
                    sw.Write(v.Department.ToString.PadRight(10)) 'Kundekonto. Avdeling.
                    sw.Write(v.Project.ToString.PadRight(10)) 'Kundekonto. Prosjekt.
                    sw.Write(v.AcObject.ToString.PadRight(10)) 'Kundekonto. Formål.
                    sw.Write("          ")                  'Kundekonto. Eksternreferanse.
                    sw.Write(v.VoucherNo.ToString("0000000000")) 'Kundekonto. Bilagsreferanse.
                    If s.VoucherTypeCreditNote = String.Empty Then 'Tekstnøkkel (x=‘01’ — ‘96’).
                        sw.Write("02")
                    Else
                        ' The setup type is padded to two characters and cut to two, so "5" gives
                        ' "05" and "123" gives "12". An empty value falls back to "02".
                        sw.Write(s.VoucherTypeCreditNote.PadLeft(2, "0"c).Substring(0, 2))
                    End If

                Else
                    sw.Write("00001500")                    'Kundekonto. Kjønn (x=‘00001500’).
                    sw.Write(v.Account.ToString("000000000000")) 'Kundekonto. Nummer.
                    sw.Write("0")                           'Kundekonto. Transaksjonstype (O-3).
                    sw.Write(v.Department.ToString.PadRight(10)) 'Kundekonto. Avdeling.
                    sw.Write(v.Project.ToString.PadRight(10)) 'Kundekonto. Prosjekt.
                    sw.Write(v.AcObject.ToString.PadRight(10)) 'Kundekonto. Formål.
                    sw.Write("          ")                  'Kundekonto. Eksternreferanse.
                    sw.Write("00000000")                    'Belop for mva.
                    sw.Write("000000000000")                'Konto for mva-belop.
                    sw.Write("0")                           'Timer (O-9)/Valuta/Vakt.
                    sw.Write("          ")                  'Opsjonsvalori. forfallsdato.
                    sw.Write("          ")                  'Opsjonsvalori. strykpris.
                    sw.Write("          ")                  'Opsjonsvalori. antall kontrakter.
                    sw.Write("          ")                  'Opsjonsvalori. spesifikasjon.
                    sw.Write(v.VoucherNo.ToString("0000000000")) 'Kundekonto. Bilagsreferanse.
                    If s.VoucherTypeInvoice = String.Empty Then 'Tekstnøkkel (x=‘01’ — ‘96’).
                        sw.Write("01")
                    Else
                        ' Same two-character rule for invoices, with "01" as the fallback.
                        sw.Write(s.VoucherTypeInvoice.PadLeft(2, "0"c).Substring(0, 2))
                    End If

                End If
            Else
                ' For other account types, negative amounts write the blank VAT and option block,
                ' then Credit as 8 digits, 12 zeros, a one-character VAT code and the dimensions.
                ' Non-negative amounts write Debit first, then the VAT character and dimensions,
                ' then the blank block.
                Select Case v.Amount < 0
                    Case True

                        sw.Write("00000000")                    'Belop for mva.
                        sw.Write("000000000000")                'Konto for mva-belop.
                        sw.Write("0")                           'Timer (O-9)/Valuta/Vakt.
                        sw.Write("          ")                  'Opsjonsvalori. forfallsdato.
                        sw.Write("          ")                  'Opsjonsvalori. strykpris.
                        sw.Write("          ")                  'Opsjonsvalori. antall kontrakter.
                        sw.Write("          ")                  'Opsjonsvalori. spesifikasjon.
                        sw.Write(v.Credit.ToString("00000000")) 'Belop for mva.

                        sw.Write("000000000000")                'Konto for mva-belop.

                        ' The VAT character is the first character of ExternalVatCode for positive
                        ' ids, for example "31" gives "3", or "3" when that code is empty.
                        ' Otherwise it is the first character of FreeVatCode, or "0".
                        If v.VatCode > 0 Then 'Timer (O-9)/Valuta/Vakt.
                            If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                                sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.Substring(0, 1))
                            Else
                                sw.Write("3")
                            End If
                        Else
                            If v.FreeVatCode <> String.Empty Then
                                sw.Write(v.FreeVatCode.Substring(0, 1))
                            Else
                                sw.Write("0")
                            End If
                        End If

                        sw.Write(v.Department.ToString.PadRight(10)) 'Kundekonto. Avdeling.
                        sw.Write(v.Project.ToString.PadRight(10)) 'Kundekonto. Prosjekt.
                        sw.Write(v.AcObject.ToString.PadRight(10)) 'Kundekonto. Formål.
                        sw.Write("          ")                  'Kundekonto. Eksternreferanse.

                    Case False
                        ' Debit is zero-padded to 8 digits, so 3000 becomes 00003000.
                        sw.Write(v.Debit.ToString("00000000"))
                        sw.Write("000000000000")                'Konto for mva-belop.

                        If v.VatCode > 0 Then 'Timer (O-9)/Valuta/Vakt.
                            If PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode <> String.Empty Then
                                sw.Write(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.Substring(0, 1))
                            Else
                                sw.Write("3")
                            End If
                        Else
                            If v.FreeVatCode <> String.Empty Then
                                sw.Write(v.FreeVatCode.Substring(0, 1))
                            Else
                                sw.Write("0")
                            End If
                        End If


                        sw.Write(v.Department.ToString.PadRight(10)) 'Kundekonto. Avdeling.
                        sw.Write(v.Project.ToString.PadRight(10)) 'Kundekonto. Prosjekt.
                        sw.Write(v.AcObject.ToString.PadRight(10)) 'Kundekonto. Formål.

                        sw.Write("          ")

                        sw.Write("00000000")                    'Belop for mva.
                        sw.Write("000000000000")                'Konto for mva-belop.
                        sw.Write("0")                           'Timer (O-9)/Valuta/Vakt.
                        sw.Write("          ")                  'Opsjonsvalori. forfallsdato.
                        sw.Write("          ")                  'Opsjonsvalori. strykpris.
                        sw.Write("          ")                  'Opsjonsvalori. antall kontrakter.
                        sw.Write("          ")                  'Opsjonsvalori. spesifikasjon.

                End Select
                ' Both non-customer branches end with the voucher reference as 10 digits and the
                ' text key, which falls back to "15" or takes two characters as above.
                sw.Write(v.VoucherNo.ToString("0000000000"))    'Kundekonto. Bilagsreferanse.
                If s.VoucherTypeGeneral = String.Empty Then     'Tekstnøkkel (x=‘01’ — ‘96’).
                    sw.Write("15")
                Else
                    sw.Write(s.VoucherTypeGeneral.PadLeft(2, "0"c).Substring(0, 2))
                End If


            End If

            ' The description is padded and cut to exactly 20 characters.
            sw.Write(v.Description.PadRight(20).Substring(0, 20))
            ' The amount is written in hundredths as 12 digits, so 1234.56 becomes 000000123456.
            ' Digits past the second decimal are rounded by the format.
            sw.Write((v.AccountingBrtoAmount * 100).ToString("000000000000"))
            ' Eleven zeros fill the next field.
            sw.Write("00000000000")

            '10000
            sw.Write((v.AccountingCurrencyAmount * 100).ToString("0000000000000"))

            ' The currency code is padded and cut to exactly 3 characters.
            sw.Write(GetAccountingCurrencyCode(v.Currency).PadRight(3).Substring(0, 3))

            ' The KID is left-aligned in 25 characters. A missing KID gives 25 spaces.
            If v.KidCode IsNot Nothing Then
                sw.Write(v.KidCode.PadRight(25))
            Else
                sw.Write(New String(" "c, 25))
            End If

            sw.Write("00000")

            ' The address block is 195 characters wide in both branches (four 35-character lines,
            ' 8 for zip, 27 for city and 20 for company number). The fourth line is always blank.
            If v.Customer Is Nothing Then
                sw.Write(New String(" "c, 35))                              'Text Line 1 Fritekst
                sw.Write(New String(" "c, 35))                              'Text Line 2 Adresse
                sw.Write(New String(" "c, 35))                              'Text Line 3 Sted
                sw.Write(New String(" "c, 35))                              'Text Line 3 Sted
                sw.Write(New String(" "c, 8))                               'Postnummer
                sw.Write(New String(" "c, 27))                              'Poststed
                sw.Write(New String(" "c, 20))                              'Adresse kobles til fi
            Else
                sw.Write(v.Customer.Name.PadRight(35).Substring(0, 35))      'Text Line 1 Fritekst
                sw.Write(v.Customer.MailingAddress.PadRight(35).Substring(0, 35))  'Text Line 2 Adresse
                sw.Write(v.Customer.MailingAddress2.PadRight(35).Substring(0, 35))  'Text Line 3 Sted
                sw.Write(New String(" "c, 35))                              'Text Line 3 Sted
                sw.Write(v.Customer.MailingZip.PadRight(8).Substring(0, 8))              'Postnummer
                sw.Write(v.Customer.MailingCity.PadRight(27).Substring(0, 27))              'Poststed
                ' The company number fills the last 20 characters, cut if longer.
                sw.Write(v.Customer.CompanyNo.PadRight(20).Substring(0, 20))                            'Adresse kobles til fi
            End If

            ' WriteLine ends the fixed-width record.
            sw.WriteLine()
        Next
        sw.Close()
        Return FileName

    End Function


#End Region

#End Region

End Class
