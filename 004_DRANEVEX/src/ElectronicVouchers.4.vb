' Writes a list of vouchers to disk in one of five bookkeeping import layouts: a SIE 4 text file,
' a semicolon CSV, two fixed-width batch variants and a dotted-date CSV. Each writer takes a
' target file name and the voucher list. It derives its own output path from that name, opens a
' StreamWriter with a fixed code page and writes the vouchers. It then closes the writer and
' returns the path it actually wrote, which callers need because the extension or whole name
' changes. Setup supplies voucher series codes, and Cache(Of Vat) maps internal VAT codes to
' external ones. All writers except the SIE one skip rows with a negative VAT code or an amount
' that rounds to zero.
Imports System.Text
Imports PELLANOR

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Write Sie to disk
    ''' </summary>
    Private Shared Function Sie4ToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

        ' Setup provides the company name for the #FNAMN header and the series codes used in each
        ' #VER line.
        Dim Setup As New Setup

        ' The extension is forced to .SI whatever the caller passed, and this changed name is what
        ' the function returns.
        FileName = IO.Path.ChangeExtension(FileName, ".SI")
        ' Code page 437 is the IBM PC character set that the "#FORMAT PC8" header below declares.
        ' The encoding and that header must change together, or readers will misdecode characters
        ' such as å and ø.
        Dim writer As New IO.StreamWriter(FileName, False, Encoding.GetEncoding(437))

        ' Point decimal and no grouping, used with the "0.##" format in #TRANS lines. This drops
        ' trailing zeros, so -1234.50 prints as "-1234.5" and 10 prints as "10".
        Dim numberFormat As New Globalization.NumberFormatInfo
        numberFormat.NumberDecimalDigits = 2
        numberFormat.NumberDecimalSeparator = "."
        numberFormat.NumberGroupSeparator = String.Empty
        numberFormat.NegativeSign = "-"

        writer.WriteLine("#FLAGGA 0")
        writer.WriteLine("#FNAMN " & Setup.SharedName)
        ' #GEN carries the date the file was generated, not any voucher date.
        writer.WriteLine("#GEN " & Now.ToString("yyyyMMdd"))
        writer.WriteLine("#FORMAT PC8")
        writer.WriteLine("#SIETYP 4")
        writer.WriteLine("#PROGRAM Galderel 3.1.4.0")

        ' These sets remember which object numbers have already been declared, so each #OBJEKT
        ' line is written once even when many vouchers share a customer, project, department or
        ' object.
        Dim _customers As New HashSet(Of Integer)
        Dim _projects As New HashSet(Of Integer)
        Dim _departments As New HashSet(Of Integer)
        Dim _acobjects As New HashSet(Of Integer)

        ' The first pass declares every referenced object, so all declarations come before the
        ' #VER blocks written in the second pass.
        For Each Voucher In Vouchers
            ' Customers are de-duplicated by Customer.ID but declared with CustomerNo. A customer
            ' with an ID of zero or less is not declared.
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 AndAlso Not _customers.Contains(Voucher.Customer.ID) Then
                writer.WriteLine("#OBJEKT 8 " & Voucher.Customer.CustomerNo & " " & QuoteFieldSie(Voucher.Customer.Name))
                _customers.Add(Voucher.Customer.ID)
            End If
            If Voucher.Project > 0 AndAlso Not _projects.Contains(Voucher.Project) Then
                ' A Project instance is given the number only so its Name can be read for the
                ' declaration text; Department and AcObject below are handled the same way.
                Dim Project As New Project
                Project.ProjectNo = Voucher.Project
                writer.WriteLine("#OBJEKT 6 " & Voucher.Project & " " & QuoteFieldSie(Project.Name))
                _projects.Add(Voucher.Project)
            End If
            If Voucher.Department > 0 AndAlso Not _departments.Contains(Voucher.Department) Then
                Dim Department As New Department
                Department.DepartmentNo = Voucher.Department
                writer.WriteLine("#OBJEKT 1 " & Voucher.Department & " " & QuoteFieldSie(Department.Name))
                _departments.Add(Voucher.Department)
            End If
            ' SIE reserves dimensions 1, 6 and 8, but dimension 20 is user-defined. It therefore
            ' needs its own #DIM line, written once when the first object is found while the set
            ' is still empty.
            If Voucher.AcObject > 0 AndAlso Not _acobjects.Contains(Voucher.AcObject) Then
                If _acobjects.Count = 0 Then
                    writer.WriteLine("#DIM 20 Objekt")
                End If
                Dim AcObject As New AcObject
                AcObject.AcObjectNo = Voucher.AcObject
                writer.WriteLine("#OBJEKT 20 " & Voucher.AcObject & " " & QuoteFieldSie(AcObject.Name))
                _acobjects.Add(Voucher.AcObject)
            End If
        Next

        ' The second pass groups consecutive rows with the same VoucherNo into one #VER block,
        ' with -1 meaning no block is open yet. The list must be ordered by voucher number,
        ' because rows with the same number that are not adjacent open a second #VER with that
        ' number.
        Dim _currentvoucherno As Integer = -1
        For Each Voucher In Vouchers
            If Voucher.VoucherNo <> _currentvoucherno Then
                ' The previous block is closed before a new header is written. For the first
                ' voucher nothing is open yet, so no brace is written.
                If _currentvoucherno >= 0 Then
                    writer.WriteLine("}")
                End If

                _currentvoucherno = Voucher.VoucherNo
                Dim journal As String
                Dim series As String
                ' The series is chosen from the first row of each voucher. A customer row from the
                ' invoice journal with amount -250 takes the credit note series, a positive or
                ' zero one takes the invoice series, and every other row takes the general series.
                If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Voucher.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
                    If Voucher.Amount < 0 Then
                        series = Setup.VoucherTypeCreditNote

                    Else
                        series = Setup.VoucherTypeInvoice

                    End If
                Else
                    series = Setup.VoucherTypeGeneral
                End If
                ' An empty or whitespace series from Setup falls back to "A".
                If String.IsNullOrWhiteSpace(series) Then
                    series = "A"
                End If
                ' The origin picks the journal name that is written, quoted, as the text field of
                ' the #VER line.
                Select Case Voucher.VoucherOrigin
                    Case VoucherOriginEnum.CashJournal
                        journal = "Kassejournal"

                    Case VoucherOriginEnum.InvoiceJournal
                        journal = "Fakturajournal"

                    Case VoucherOriginEnum.WebJournal
                        journal = "Webjournal"

                End Select
                writer.WriteLine(String.Format("#VER {0} {1} {2} {3}", QuoteFieldSie(series), Voucher.VoucherNo, Voucher.VoucherDate.ToString("yyyyMMdd"), QuoteFieldSie(journal)))
                writer.WriteLine("{")

            End If

            ' The object list for one transaction is built as "dimension object" pairs joined by
            ' spaces inside braces.
            Dim _details As New List(Of String)

            If Voucher.Department > 0 Then
                _details.Add("1 " & Voucher.Department)
            End If

            If Voucher.Project > 0 Then
                _details.Add("6 " & Voucher.Project)
            End If

            If Voucher.AcObject > 0 Then
                _details.Add("20 " & Voucher.AcObject)
            End If

            ' Customer rows are posted to account 1510, with the customer's account number
            ' attached as a dimension 8 object. With department 3, project 12 and account 10045
            ' the list becomes "{1 3 6 12 8 10045}". Other rows post straight to Voucher.Account
            ' with only the department, project and object pairs.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                _details.Add("8 " & Voucher.Account)
                writer.WriteLine("#TRANS {0} {1} {2} {3} {4}", 1510, "{" & Join(_details.ToArray, " ") & "}", Voucher.Amount.ToString("0.##", numberFormat), Voucher.VoucherDate.ToString("yyyyMMdd"), QuoteFieldSie(Voucher.Description))

            Else
                writer.WriteLine("#TRANS {0} {1} {2} {3} {4}", Voucher.Account, "{" & Join(_details.ToArray, " ") & "}", Voucher.Amount.ToString("0.##", numberFormat), Voucher.VoucherDate.ToString("yyyyMMdd"), QuoteFieldSie(Voucher.Description))
            End If

        Next
        ' Closes the last open block. With an empty list no block was opened, so only the header
        ' and no braces are written.
        If _currentvoucherno >= 0 Then
            writer.WriteLine("}")
        End If
        ' Closing flushes the buffered text; the file is incomplete until this runs.
        writer.Close()

        Return FileName

    End Function

    ''' <summary>
    ''' Writes one semicolon-separated row per kept voucher line with a fixed column order of 20
    ''' fields. Customer rows and other rows add the same number of columns, so the date always
    ''' lands in the last column.
    ''' </summary>
    Private Shared Function VismaEnterpriseToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String

        ' The extension becomes .csv, and the renamed path is returned.
        FileName = IO.Path.ChangeExtension(FileName, ".csv")
        ' Code page 1252 is the Windows Western European character set.
        Dim writer As New IO.StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        ' Comma decimal with no grouping. With the "n" format and two decimal digits, 1234.5
        ' prints as "1234,50" and -12 as "-12,00".
        Dim numberFormat As New Globalization.NumberFormatInfo
        numberFormat.NumberDecimalDigits = 2
        numberFormat.NumberDecimalSeparator = ","
        numberFormat.NumberGroupSeparator = String.Empty
        numberFormat.NegativeSign = "-"

        For Each Voucher In Vouchers
            ' Rows with a negative VAT code are dropped, and so are rows whose Amount rounds to
            ' zero at two decimals: 0.004 rounds to 0.00 and is skipped, while 0.005 rounds away
            ' from zero to 0.01 and is kept. The test uses Amount, but the amount column is filled
            ' from BrtoAmount.
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                Continue For
            End If
            Dim _details As New List(Of String)


            ' Columns in order: account, department, project, two blanks, object, four blanks,
            ' gross amount, text, voucher number, VAT code. Department, project and object are
            ' written as numbers even when zero.
            _details.Add(CStr(Voucher.Account))
            _details.Add(CStr(Voucher.Department))
            _details.Add(CStr(Voucher.Project))
            _details.Add(String.Empty)
            _details.Add(String.Empty)
            _details.Add(CStr(Voucher.AcObject))
            _details.Add(String.Empty)
            _details.Add(String.Empty)
            _details.Add(String.Empty)
            _details.Add(String.Empty)
            _details.Add(Voucher.BrtoAmount.ToString("n", numberFormat))
            _details.Add(Voucher.Description)
            _details.Add(CStr(Voucher.VoucherNo))
            ' A positive VAT code is looked up in Cache(Of Vat) and its external code is used when
            ' one is set. A code of zero uses FreeVatCode, or "0" when that is empty. Negative
            ' codes never reach here because of the filter above.
            If Voucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    _details.Add(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                Else
                    _details.Add("801")    '801 = FY 25%
                End If
            Else
                If Voucher.FreeVatCode <> String.Empty Then
                    _details.Add(Voucher.FreeVatCode)
                Else
                    _details.Add(CStr(0))
                End If
            End If

            ' Customer rows repeat the account as the customer number, then add a reference, two
            ' dates and the "K" marker. An invoice number takes precedence over a due date, and
            ' when neither is present the reference and dates stay empty.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                _details.Add(CStr(Voucher.Account))
                If Voucher.InvoiceNo > 0 Then
                    _details.Add(CStr(Voucher.InvoiceNo))
                    _details.Add(String.Empty)
                    _details.Add(String.Empty)
                    _details.Add("K")
                ElseIf Voucher.DueDate.HasValue Then
                    ' Without an invoice number, the voucher number fills the reference column and
                    ' the voucher and due dates are written as ddMMyyyy.
                    _details.Add(CStr(Voucher.VoucherNo))
                    _details.Add(Voucher.VoucherDate.ToString("ddMMyyyy"))
                    _details.Add(CType(Voucher.DueDate.Value, DateTime).ToString("ddMMyyyy"))
                    _details.Add("K")
                Else
                    _details.Add(String.Empty)
                    _details.Add(String.Empty)
                    _details.Add(String.Empty)
                    _details.Add("K")
                End If
            Else
                ' Other rows get five empty columns so the voucher date keeps the same position as
                ' on customer rows.
                _details.Add(String.Empty)
                _details.Add(String.Empty)
                _details.Add(String.Empty)
                _details.Add(String.Empty)
                _details.Add(String.Empty)
            End If
            _details.Add(Voucher.VoucherDate.ToString("ddMMyyyy"))
            writer.WriteLine(MakeCsv(_details, ";"c))
        Next

        writer.Close()

        Return FileName

    End Function

    ''' <summary>
    ''' Writes one fixed-width record per kept voucher line. Each field is padded to its width with
    ''' PadRight, which pads but never truncates, so a value longer than its width shifts every
    ''' later column.
    ''' </summary>
    Private Shared Function AgressoToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher), ByVal client As String, ByVal batch As Integer) As String

        ' Setup records
        Dim Setup As New Setup

        ' The name is rebuilt in the same directory as client, then today's yyyyMMdd, then the
        ' original base name, then .gl7. Client "10" and base name "bilag" give "10", the date
        ' digits and "bilag.gl7".
        FileName = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), client & Now.ToString("yyyyMMdd") & IO.Path.GetFileNameWithoutExtension(FileName) & ".gl7")
        Dim writer As New IO.StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        For Each Voucher In Vouchers

            ' Same filter as the other writers: a negative VAT code or an Amount that rounds to
            ' zero at two decimals skips the row.
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                Continue For
            End If
            writer.Write(batch.ToString.PadRight(25)) ' Char(25) Batchens laveste nivå
            writer.Write("KP".PadRight(25)) ' Char(25) Batchens type (Alltid KP (Kasraparatjournal))

            ' Customer rows use a series chosen by the sign of the amount, module AR and account
            ' 1500 in dimension 1. The customer's own account goes into the Kontonummer field
            ' further on. Other rows use the general series, module GL and their own account.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                If Voucher.Amount < 0 Then
                    writer.Write(Setup.VoucherTypeCreditNote.PadRight(25)) '  Char(25) Bilagsserie/postens type
                Else
                    writer.Write(Setup.VoucherTypeInvoice.PadRight(25)) '  Char(25) Bilagsserie/postens type
                End If
                writer.Write("AR") ' Char(2) AG-modul
                writer.Write(client.PadRight(25)) ' Char(25) Selskap
                writer.Write(1500.ToString.PadRight(25)) ' Char(25) Dimensjon 1: Konto
            Else
                writer.Write(Setup.VoucherTypeGeneral.PadRight(25)) ' Char(25) Bilagsserie/postens type
                writer.Write("GL") ' Char(2) AG-modul
                writer.Write(client.PadRight(25)) ' Char(25) Selskap
                writer.Write(Voucher.Account.ToString.PadRight(25)) ' Char(25) Dimensjon 1: Konto
            End If
            ' Dimensions with zero or negative numbers are written as 25 spaces so the record
            ' keeps its width.
            writer.Write(If(Voucher.Department > 0, Voucher.Department.ToString.PadRight(25), Space(25))) ' Char(25) Dimensjon 2: Avd.
            writer.Write(If(Voucher.Project > 0, Voucher.Project.ToString.PadRight(25), Space(25))) ' Char(25) Dimensjon 3: Prosjekt
            writer.Write(If(Voucher.AcObject > 0, Voucher.AcObject.ToString.PadRight(25), Space(25))) ' Char(25) Dimensjon 4: Din ref.
            writer.Write(Space(25)) ' Char(25) Dimensjon 5: Fri for kunder
            writer.Write(Space(25)) ' Char(25) Dimensjon 6: Fri for kunder
            writer.Write(Space(25)) ' Char(25) Dimensjon 7: Fri for kunder
            writer.Write(Space(25)) ' Char(25) Dimensjon 8: Fri for kunder
            ' VAT resolution matches the semicolon CSV writer, except that a missing external code
            ' falls back to the internal VAT code itself.
            If Voucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.PadRight(25)) ' Char(25) Mva.kode
                Else
                    writer.Write(Voucher.VatCode.ToString.PadRight(25)) ' Char(25) Mva.kode
                End If
            Else
                If Voucher.FreeVatCode <> String.Empty Then
                    writer.Write(Voucher.FreeVatCode.PadRight(25)) ' Char(25) Mva.kode
                Else
                    writer.Write("0".PadRight(25)) ' Char(25) Mva.kode
                End If
            End If

            writer.Write(Space(25)) ' Char(25) Egendefinert felt
            ' Without a currency, NOK and the gross amount fill the currency fields; otherwise the
            ' voucher's currency and CurrencyAmount are used. Amounts are scaled by 100 and
            ' printed as 20 characters. 123.45 becomes "00000000000000012345", and -7.5 becomes
            ' "-0000000000000000750", a minus sign followed by 19 digits.
            If String.IsNullOrWhiteSpace(Voucher.Currency) Then
                writer.Write("NOK".PadRight(25)) ' Char(25) Valutakode
                writer.Write(Space(2)) ' Char(2) Mellomrom
                writer.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000")) ' Char(23) Valutabeløp
            Else
                ' Med valuta
                writer.Write(Voucher.Currency.PadRight(25)) ' Char(25) Valutakode
                writer.Write(Space(2)) ' Char(2) Mellomrom
                writer.Write((Voucher.CurrencyAmount * 100).ToString("00000000000000000000;-0000000000000000000")) ' Char(23) Valutabeløp
            End If

            ' The home-currency amount is always BrtoAmount, scaled and formatted the same way.
            writer.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000")) ' Char(23) Beløp
            writer.Write(Space(11)) ' Char(11) Disponibel
            writer.Write(Space(20)) ' Char(20) Overforingsdato
            writer.Write("00000000000000000000") ' Char(20) Overføringstransaksjon
            writer.Write("00000000000000000000") ' Char(20) Overføringsbil.serie/type
            writer.Write(Voucher.Description.PadRight(255)) ' Char(255) Transaksjonstekst
            writer.Write(Voucher.VoucherDate.ToString("yyyyMMdd")) ' Char(8) Posteringsdato
            writer.Write(Voucher.VoucherDate.ToString("yyyyMMdd")) ' Char(8) Beregningsdato
            writer.Write(Voucher.VoucherNo.ToString.PadRight(15)) ' Char(15) Bilagsnr.
            writer.Write(Space(6)) ' Char(6) Brukerid
            writer.Write(Space(1)) ' Char(1) Bilagstype - N = Normalbilag, R = Reverseringsbilag, S = Utligningsbilag
            ' The voucher number is written a second time here, padded to 100 characters.
            writer.Write(Voucher.VoucherNo.ToString.PadRight(100)) ' Char(100) Feilkode
            writer.Write(Space(255)) ' Char(255) Tekstkode
            ' A due date is written as yyyyMMdd; otherwise eight spaces keep the width.
            If Voucher.DueDate.HasValue Then
                writer.Write(Voucher.DueDate.Value.ToString("yyyyMMdd")) ' Char(8) Forfallsdato (ÅÅÅÅMMdd)
            Else
                writer.Write(Space(8)) ' Char(8) Forfallsdato (ÅÅÅÅMMdd)
            End If
            writer.Write(Space(8)) ' Char(8) Kontrollsiffer Del 2
            writer.Write("00000000000000000000") ' Char(20) Blankett nr.
            writer.Write(Space(25)) ' Char(25) Leverandørfaktura nr.
            writer.Write(Space(15)) ' Char(15) Sys-bruker
            ' The KID payment reference is padded to 27 characters, or replaced by blanks when it
            ' is empty.
            If String.IsNullOrWhiteSpace(Voucher.KidCode) Then
                writer.Write(Space(27)) ' Char(27) Kid
            Else
                writer.Write(Voucher.KidCode.PadRight(27)) ' Char(27) Kid
            End If

            writer.Write(Space(2)) ' Char(2) Vinnland
            writer.Write(Space(1)) ' Char(1) Debet/Kredit (D=Debet end=Kredit)

            ' Customer rows put "R" and the customer's account here, pairing with the 1500 written
            ' in dimension 1. Other rows leave both fields blank.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                writer.Write("R") ' Char(1) Kolonnetype (R for resultatføring, B for balanse)
                writer.Write(Voucher.Account.ToString.PadRight(25)) ' Char(25) Kontonummer
            Else
                writer.Write(Space(1)) ' Char(1) Kolonnetype (R for resultatføring, B for balanse)
                writer.Write(Space(25)) ' Char(25) Kontonummer
            End If

            writer.Write(Space(1)) ' Char(1) Belastningskode for avgiftsfrie kontoer (J eller Tom)
            writer.Write(Space(15)) ' Char(15) Skjema, avgangskode
            writer.Write(Space(9)) ' Char(9) Økonomisk transaksjonskode

            writer.Write(Space(25)) ' Char(25) Annen/økonomisk transaksjonskode
            writer.Write(Space(25)) ' Char(25) Reserver for framtiden
            writer.Write(Space(25)) ' Char(25) Reserver for framtiden
            writer.Write(Space(255)) ' Char(255) Fritekst for kunder
            writer.Write(Space(160)) ' Char(160) Fritekst for kunder
            writer.Write(Space(40)) ' Char(40) Fritekst for kunder
            writer.Write(Space(40)) ' Char(40) Fritekst for kunder
            writer.Write(Space(35)) ' Char(35) Fritekst for kunder
            writer.Write(Space(2)) ' Char(2) Mellomrom
            writer.Write(Space(25)) ' Char(25) Kontonummer vedkommende betaler
            writer.Write(Space(15)) ' Char(15) Filler/spareplass
            writer.Write(Space(3)) ' Char(3) Produksjonsnr.
            writer.Write(Space(25)) ' Char(25) Serienr.
            writer.Write("00000000000000000000") ' Char(20) Logg av bruker og datamaskin
            writer.Write("00000000000000000000") ' Char(20) Attributt nr.
            writer.Write(Space(4)) ' Char(4) Attributt/delsystem
            writer.Write(Space(3)) ' Char(3) Ergodisk linkbase nr. (DSBu)
            writer.Write(Space(2)) ' Char(2) Filler/spareplass
            writer.Write(Space(13)) ' Char(13) Filler/spareplass
            writer.Write(Space(11)) ' Char(11) Filler/spareplass
            writer.Write(Space(15)) ' Char(15) Filler/spareplass
            ' These two spaces fill the CrLf field, and the WriteLine that follows adds the real
            ' line break.
            writer.Write(Space(2)) ' Char(2) CrLf = Carrige return

            writer.WriteLine()

        Next

        writer.Close()

        Return FileName

    End Function


    ''' <summary>
    ''' Same record layout as AgressoToDisk, with four differences. The batch type is BI instead of
    ''' KP, and the customer branch also needs a Customer object. Empty department, project and
    ''' object fields are written as "0" rather than spaces, and the object moves from dimension 4
    ''' to dimension 5.
    ''' </summary>
    Private Shared Function AgressoToDiskSpesial(ByVal FileName As String, ByVal Vouchers As List(Of Voucher), ByVal client As String, ByVal batch As Integer) As String
        ' Setup records
        Dim Setup As New Setup

        ' The output name is built the same way: client, today's yyyyMMdd, base name, .gl7.
        FileName = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), client & Now.ToString("yyyyMMdd") & IO.Path.GetFileNameWithoutExtension(FileName) & ".gl7")
        Dim writer As New IO.StreamWriter(FileName, False, Encoding.GetEncoding(1252))

        For Each Voucher In Vouchers

            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                Continue For
            End If
            writer.Write(batch.ToString.PadRight(25)) ' Char(25) Batchens laveste nivå
            writer.Write("BI".PadRight(25)) ' Char(25) Batchens type (Alltid BI (Bukførings import? AgrDefault))


            ' A customer-type row without a Customer object takes the general branch with its own
            ' account in dimension 1. The same condition is repeated for the Kontonummer field so
            ' both parts of the record agree.
            If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Voucher.Customer IsNot Nothing Then
                If Voucher.Amount < 0 Then
                    writer.Write(Setup.VoucherTypeCreditNote.PadRight(25)) '  Char(25) Bilagsserie/postens type
                Else
                    writer.Write(Setup.VoucherTypeInvoice.PadRight(25)) '  Char(25) Bilagsserie/postens type
                End If
                writer.Write("AR") ' Char(2) AG-modul
                writer.Write(client.PadRight(25)) ' Char(25) Selskap
                writer.Write(1500.ToString.PadRight(25)) ' Char(25) Dimensjon 1: Konto
            Else
                writer.Write(Setup.VoucherTypeGeneral.PadRight(25)) ' Char(25) Bilagsserie/postens type
                writer.Write("GL") ' Char(2) AG-modul
                writer.Write(client.PadRight(25)) ' Char(25) Selskap
                writer.Write(Voucher.Account.ToString.PadRight(25)) ' Char(25) Dimensjon 1: Konto
            End If
            ' Missing dimensions are written as "0" padded to 25.
            writer.Write(If(Voucher.Department > 0, Voucher.Department.ToString.PadRight(25), 0.ToString.PadRight(25))) ' Char(25) Dimensjon 2: Avd.
            writer.Write(If(Voucher.Project > 0, Voucher.Project.ToString.PadRight(25), 0.ToString.PadRight(25))) ' Char(25) Dimensjon 3: Prosjekt
            ' Dimension 4 is always blank in this variant.
            writer.Write(Space(25)) ' Char(25) Dimensjon 4: Din ref.
            writer.Write(If(Voucher.AcObject > 0, Voucher.AcObject.ToString.PadRight(25), 0.ToString.PadRight(25))) ' Char(25) Dimensjon 5: Fri for kunder
            writer.Write(Space(25)) ' Char(25) Dimensjon 6: Fri for kunder
            writer.Write(Space(25)) ' Char(25) Dimensjon 7: Fri for kunder
            writer.Write(Space(25)) ' Char(25) Dimensjon 8: Fri for kunder
            If Voucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.PadRight(25)) ' Char(25) Mva.kode
                Else
                    writer.Write(Voucher.VatCode.ToString.PadRight(25)) ' Char(25) Mva.kode
                End If
            Else
                If Voucher.FreeVatCode <> String.Empty Then
                    writer.Write(Voucher.FreeVatCode.PadRight(25)) ' Char(25) Mva.kode
                Else
                    writer.Write("0".PadRight(25)) ' Char(25) Mva.kode
                End If
            End If
            ' From here, currency, amounts, dates, voucher number, KID and the filler fields
            ' follow the same layout and rules as AgressoToDisk.
            writer.Write(Space(25)) ' Char(25) Egendefinert felt
            If String.IsNullOrWhiteSpace(Voucher.Currency) Then
                writer.Write("NOK".PadRight(25)) ' Char(25) Valutakode
                writer.Write(Space(2)) ' Char(2) Mellomrom
                writer.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000")) ' Char(23) Valutabeløp
            Else
                ' Med valuta
                writer.Write(Voucher.Currency.PadRight(25)) ' Char(25) Valutakode
                writer.Write(Space(2)) ' Char(2) Mellomrom
                writer.Write((Voucher.CurrencyAmount * 100).ToString("00000000000000000000;-0000000000000000000")) ' Char(23) Valutabeløp
            End If

            writer.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000")) ' Char(23) Beløp
            writer.Write(Space(11)) ' Char(11) Disponibel
            writer.Write(Space(20)) ' Char(20) Overforingsdato
            writer.Write("00000000000000000000") ' Char(20) Overføringstransaksjon
            writer.Write("00000000000000000000") ' Char(20) Overføringsbil.serie/type
            writer.Write(Voucher.Description.PadRight(255)) ' Char(255) Transaksjonstekst
            writer.Write(Voucher.VoucherDate.ToString("yyyyMMdd")) ' Char(8) Posteringsdato
            writer.Write(Voucher.VoucherDate.ToString("yyyyMMdd")) ' Char(8) Beregningsdato
            writer.Write(Voucher.VoucherNo.ToString.PadRight(15)) ' Char(15) Bilagsnr.
            writer.Write(Space(6)) ' Char(6) Brukerid
            writer.Write(Space(1)) ' Char(1) Bilagstype - N = Normalbilag, R = Reverseringsbilag, S = Utligningsbilag
            writer.Write(Voucher.VoucherNo.ToString.PadRight(100)) ' Char(100) Feilkode
            writer.Write(Space(255)) ' Char(255) Tekstkode
            If Voucher.DueDate.HasValue Then
                writer.Write(Voucher.DueDate.Value.ToString("yyyyMMdd")) ' Char(8) Forfallsdato (ÅÅÅÅMMdd)
            Else
                writer.Write(Space(8)) ' Char(8) Forfallsdato (ÅÅÅÅMMdd)
            End If
            writer.Write(Space(8)) ' Char(8) Kontrollsiffer Del 2
            writer.Write("00000000000000000000") ' Char(20) Blankett nr.
            writer.Write(Space(25)) ' Char(25) Leverandørfaktura nr.
            writer.Write(Space(15)) ' Char(15) Sys-bruker
            If String.IsNullOrWhiteSpace(Voucher.KidCode) Then
                writer.Write(Space(27)) ' Char(27) Kid
            Else
                writer.Write(Voucher.KidCode.PadRight(27)) ' Char(27) Kid
            End If

            writer.Write(Space(2)) ' Char(2) Vinnland
            writer.Write(Space(1)) ' Char(1) Debet/Kredit (D=Debet end=Kredit)

            ' The customer check matches the one above, so "R" and the customer's account appear
            ' only on rows that took the AR branch.
            If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Voucher.Customer IsNot Nothing Then
                writer.Write("R") ' Char(1) Kolonnetype (R for resultatføring, B for balanse)
                writer.Write(Voucher.Account.ToString.PadRight(25)) ' Char(25) Kontonummer
            Else
                writer.Write(Space(1)) ' Char(1) Kolonnetype (R for resultatføring, B for balanse)
                writer.Write(Space(25)) ' Char(25) Kontonummer
            End If

            writer.Write(Space(1)) ' Char(1) Belastningskode for avgiftsfrie kontoer (J eller Tom)
            writer.Write(Space(15)) ' Char(15) Skjema, avgangskode
            writer.Write(Space(9)) ' Char(9) Økonomisk transaksjonskode

            writer.Write(Space(25)) ' Char(25) Annen/økonomisk transaksjonskode
            writer.Write(Space(25)) ' Char(25) Reserver for framtiden
            writer.Write(Space(25)) ' Char(25) Reserver for framtiden
            writer.Write(Space(255)) ' Char(255) Fritekst for kunder
            writer.Write(Space(160)) ' Char(160) Fritekst for kunder
            writer.Write(Space(40)) ' Char(40) Fritekst for kunder
            writer.Write(Space(40)) ' Char(40) Fritekst for kunder
            writer.Write(Space(35)) ' Char(35) Fritekst for kunder
            writer.Write(Space(2)) ' Char(2) Mellomrom
            writer.Write(Space(25)) ' Char(25) Kontonummer vedkommende betaler
            writer.Write(Space(15)) ' Char(15) Filler/spareplass
            writer.Write(Space(3)) ' Char(3) Produksjonsnr.
            writer.Write(Space(25)) ' Char(25) Serienr.
            writer.Write("00000000000000000000") ' Char(20) Logg av bruker og datamaskin
            writer.Write("00000000000000000000") ' Char(20) Attributt nr.
            writer.Write(Space(4)) ' Char(4) Attributt/delsystem
            writer.Write(Space(3)) ' Char(3) Ergodisk linkbase nr. (DSBu)
            writer.Write(Space(2)) ' Char(2) Filler/spareplass
            writer.Write(Space(13)) ' Char(13) Filler/spareplass
            writer.Write(Space(11)) ' Char(11) Filler/spareplass
            writer.Write(Space(15)) ' Char(15) Filler/spareplass
            writer.Write(Space(2)) ' Char(2) CrLf = Carrige return

            writer.WriteLine()

        Next

        writer.Close()

        Return FileName

    End Function

    ''' <summary>
    ''' Writes one semicolon row per kept voucher line, with dates as dd.MM.yyyy, separate debit and
    ''' credit columns, and blank department and project columns when there is no number.
    ''' </summary>
    Private Shared Function MaritechToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        Dim Setup As New Setup

        ' The path with a .csv extension is kept in its own variable, and that is the path
        ' returned.
        Dim MaritechFileName As String = IO.Path.ChangeExtension(FileName, ".csv")
        Dim writer As New IO.StreamWriter(MaritechFileName, False, Encoding.GetEncoding(1252))

        ' Point decimal with no grouping, so the "n" format turns -99.9 into "-99.90".
        Dim numberFormat As New Globalization.NumberFormatInfo
        numberFormat.NumberDecimalDigits = 2
        numberFormat.NumberDecimalSeparator = "."
        numberFormat.NumberGroupSeparator = String.Empty
        numberFormat.NegativeSign = "-"

        For Each Voucher In Vouchers
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then
                Continue For
            End If

            Dim _details As New List(Of String)

            ' Columns in order: voucher number, voucher date twice, series, text, debit, credit,
            ' VAT code, gross amount, due date, KID, department, project.
            _details.Add(CStr(Voucher.VoucherNo))
            _details.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy")) 'Bilagsdato
            _details.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy")) ' Fradato
            ' Customer rows pick the credit note or invoice series by the sign of Amount,
            ' regardless of origin. Other rows take the general series.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                If Voucher.Amount < 0 Then
                    _details.Add(Setup.VoucherTypeCreditNote) ' Bilagsserie/postens type
                Else
                    _details.Add(Setup.VoucherTypeInvoice) ' Bilagsserie/postens type
                End If
            Else
                _details.Add(Setup.VoucherTypeGeneral) ' Bilagsserie/postens type
            End If
            _details.Add(Voucher.Description) 'Bilagstekst
            ' CStr formats Debit and Credit with the current culture rather than numberFormat, so
            ' their decimal separator follows the machine's regional settings.
            _details.Add(CStr(Voucher.Debit)) ' Debet
            _details.Add(CStr(Voucher.Credit)) ' Kredit
            ' A VAT code of zero writes FreeVatCode, or "0" when it is empty. Other codes use the
            ' external code when set. Failing that, the percentage is mapped: 6 to 10 gives 6, 13
            ' to 17 gives 5, and anything else gives 4. So 15 gives 5, 8 gives 6, and 12 gives 4.
            If Voucher.VatCode = 0 Then
                If String.IsNullOrEmpty(Voucher.FreeVatCode) Then
                    _details.Add(CStr(0)) 'Dagsavgift
                Else
                    _details.Add(Voucher.FreeVatCode) 'Fri MVA-kode
                End If

            Else
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    _details.Add(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode) 'MVA-kode
                Else
                    Dim _vatno As Decimal = Cache(Of Vat).GetID(Voucher.VatCode).Percentage
                    If _vatno >= 6 AndAlso _vatno <= 10 Then
                        _details.Add(CStr(6)) 'MVA-kode 6/8
                    ElseIf _vatno >= 13 AndAlso _vatno <= 17 Then
                        _details.Add(CStr(5)) 'MVA-kode 13/15
                    Else
                        _details.Add(CStr(4)) 'MVA-kode 25
                    End If
                End If
            End If
            ' The amount column uses AccountingBrtoAmount, unlike the other writers, which use
            ' BrtoAmount.
            _details.Add(Voucher.AccountingBrtoAmount.ToString("n", numberFormat))
            ' The KID is written only together with a due date, with a null KID written as empty
            ' text. Without a due date both columns are empty, even if a KID is set.
            If Voucher.DueDate.HasValue Then
                _details.Add(Voucher.DueDate.Value.ToString("dd.MM.yyyy"))
                _details.Add(If(Voucher.KidCode, String.Empty))
            Else
                _details.Add(String.Empty)
                _details.Add(String.Empty)
            End If
            ' Department and project are left empty when zero or less, so the importer sees no
            ' value rather than a 0.
            If Voucher.Department > 0 Then
                _details.Add(CStr(Voucher.Department))
            Else
                _details.Add(String.Empty)
            End If
            If Voucher.Project > 0 Then
                _details.Add(CStr(Voucher.Project))
            Else
                _details.Add(String.Empty)
            End If

            writer.WriteLine(MakeFields(_details, ";"c, """',"))
        Next

        writer.Close()

        Return MaritechFileName

    End Function

End Class
