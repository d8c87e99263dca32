' Writes a list of Voucher posting rows to a file in one of several accounting import layouts: SIE
' 4 text, two semicolon-separated CSV layouts, and a fixed-width .gl7 record layout that comes in
' two variants. Each function derives the output path from the given file name and opens a
' StreamWriter that overwrites any existing file using a fixed code page. It then writes the rows,
' closes the writer and returns the path it actually wrote, so callers must use that return value
' rather than the name they passed in. Setup supplies the voucher series codes, and Cache(Of Vat)
' maps internal VAT codes to external ones. Every writer except the SIE 4 one drops rows whose
' VatCode is negative or whose Amount rounds to zero at two decimals.
Imports System.IdentityModel.Tokens.Jwt
Imports System.IO
Imports System.Text
Imports Economic.Api
Imports Economic.Api.Dtos
Imports Economic.Api.Client
Imports PELLANOR

Partial Public Class ElectronicVouchers
#Region " Export Sie4 "
    ''' <summary>
    ''' Produces a SIE 4 file in two passes over the same list. The first pass writes each dimension
    ''' object once; the second writes the #VER blocks with their #TRANS lines. Unlike the other
    ''' exporters, it keeps every row, including zero amounts and negative VAT codes.
    ''' </summary>
    Private Shared Function Sie4ToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        Dim Setup As New Setup
        ' The extension is forced to .SI, so an input such as "export.txt" becomes "export.SI",
        ' and that changed name is the one returned.
        FileName = System.IO.Path.ChangeExtension(FileName, ".SI")
        ' Code page 437 is the character set that the #FORMAT PC8 header below declares, so Nordic
        ' letters in names and texts must be encoded with it.
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(437))

        ' Culture-independent number format, so amounts always use a point and no thousands
        ' separators, whatever the machine's regional settings are. Only the decimal point and
        ' minus sign matter for the "0.##" pattern used below; NumberDecimalDigits has no effect
        ' on a custom pattern.
        Dim nf As New System.Globalization.NumberFormatInfo
        nf.NumberDecimalDigits = 2
        nf.NumberDecimalSeparator = "."
        nf.NumberGroupSeparator = String.Empty
        nf.NegativeSign = "-"

        'Id & E-blag
        sw.WriteLine("#FLAGGA 0")
        ' Company name header, taken from Setup.
        sw.WriteLine("#FNAMN " & Setup.SharedName)
        ' The generation date comes from the local clock at export time, in yyyyMMdd form.
        sw.WriteLine("#GEN " & Now.ToString("yyyyMMdd"))
        sw.WriteLine("#FORMAT PC8")
        sw.WriteLine("#SIETYP 4")
        sw.WriteLine("#PROGRAM Galderel 3.1.4.0")

        ' The four sets track which dimension objects have already been written, so each #OBJEKT
        ' line appears only once, even when many rows share an object. Customers are tracked by
        ' ID, while projects, departments and objects are tracked by their numbers.
        Dim Customers = New HashSet(Of Integer)
        Dim Projects = New HashSet(Of Integer)
        Dim Departments = New HashSet(Of Integer)
        Dim AcObjects = New HashSet(Of Integer)

        'Siete-Objekter
        For Each Voucher In Vouchers
            ' A customer is skipped when it is missing or its ID is 0 or less. The object line
            ' uses CustomerNo as the object number under dimension 8, while duplicates are
            ' detected by ID.
            If Voucher.Customer IsNot Nothing AndAlso Voucher.Customer.ID > 0 AndAlso Not Customers.Contains(Voucher.Customer.ID) Then
                sw.WriteLine("#OBJEKT 8 " & Voucher.Customer.CustomerNo & " " & QuoteFieldSie(Voucher.Customer.Name))
                Customers.Add(Voucher.Customer.ID)
            End If
            ' Project numbers of 0 or less mean "no project", so no object line is written and the
            ' row's #TRANS gets no dimension 6 entry.
            If Voucher.Project > 0 AndAlso Not Projects.Contains(Voucher.Project) Then
                ' A Project is built with only ProjectNo set, and its Name becomes the object's
                ' text.
                Dim Project As New Project
                Project.ProjectNo = Voucher.Project
                sw.WriteLine("#OBJEKT 6 " & Voucher.Project & " " & QuoteFieldSie(Project.Name))
                Projects.Add(Voucher.Project)
            End If
            ' Same pattern as projects, under dimension 1.
            If Voucher.Department > 0 AndAlso Not Departments.Contains(Voucher.Department) Then
                Dim Department As New Department
                Department.DepartmentNo = Voucher.Department
                sw.WriteLine("#OBJEKT 1 " & Voucher.Department & " " & QuoteFieldSie(Department.Name))
                Departments.Add(Voucher.Department)
            End If
            ' Same pattern, under dimension 20.
            If Voucher.AcObject > 0 AndAlso Not AcObjects.Contains(Voucher.AcObject) Then
                ' Dimensions from 20 upward are not predefined in SIE, so dimension 20 is declared
                ' once, just before its first object; an empty set means no dimension 20 object
                ' has been written yet.
                If AcObjects.Count = 0 Then
                    sw.WriteLine("#DIM 20 Objekt")
                End If
                Dim AcObject As New AcObject
                AcObject.AcObjectNo = Voucher.AcObject
                sw.WriteLine("#OBJEKT 20 " & Voucher.AcObject & " " & QuoteFieldSie(AcObject.Name))
                AcObjects.Add(Voucher.AcObject)
            End If

        Next

        'Vouchers
        Dim LastVoucher As Integer = -1
        ' Holds the series chosen for the voucher currently open and is only assigned when a new
        ' voucher starts.
        Dim VoucherType As String
        ' Rows are grouped only by comparing each row with the previous one, so all rows of a
        ' voucher must be adjacent in the list. If a voucher number reappears later, a second #VER
        ' block with the same number is written.
        For Each Voucher In Vouchers

            ' A change of VoucherNo closes the previous block, if one is open, and opens a new
            ' one. The first row of each voucher therefore decides that voucher's series, date and
            ' text.
            If Voucher.VoucherNo <> LastVoucher Then
                ' LastVoucher is still -1 on the first row, so no "}" is written before the first
                ' #VER.
                If LastVoucher >= 0 Then
                    sw.WriteLine("}")
                End If
                LastVoucher = Voucher.VoucherNo
                'Let vouchertype vary according to track in sales
                If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Voucher.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
                    If Voucher.Amount < 0 Then
                        VoucherType = Setup.VoucherTypeCreditNote

                    Else
                        VoucherType = Setup.VoucherTypeInvoice
                    End If

                Else
                    VoucherType = Setup.VoucherTypeGeneral
                End If
                ' If Setup has no code for the chosen series, "A" is used, so #VER never gets an
                ' empty series.
                If String.IsNullOrWhiteSpace(VoucherType) Then VoucherType = "A"
                Dim Description As String
                ' Each of the three handled origins maps to a fixed journal name, which becomes
                ' the #VER text.
                Select Case Voucher.VoucherOrigin
                    Case VoucherOriginEnum.CashJournal
                        Description = "Kassejournal"
                    Case VoucherOriginEnum.InvoiceJournal
                        Description = "Fakturajournal"
                    Case VoucherOriginEnum.WebJournal
                        Description = "Webjournal"
                End Select
                ' The #VER line holds the series, the voucher number, the voucher date as yyyyMMdd
                ' and the text; the series and the text go through QuoteFieldSie.
                sw.WriteLine(String.Format("#VER {0} {1} {2} {3}", QuoteFieldSie(VoucherType), Voucher.VoucherNo, Voucher.VoucherDate.ToString("yyyyMMdd"), QuoteFieldSie(Description)))
                sw.WriteLine("{")
            End If

            'Compose DIM fields for transactions
            Dim Dim8 As New List(Of String)
            If Voucher.Department > 0 Then Dim8.Add("1 " & Voucher.Department)
            If Voucher.Project > 0 Then Dim8.Add("6 " & Voucher.Project)
            If Voucher.AcObject > 0 Then Dim8.Add("20 " & Voucher.AcObject)
            ' A customer row is posted to account 1510, and its Account value is added as the
            ' dimension 8 object. Example: Department 3, Project 12, Account 4711 gives "{1 3 6 12
            ' 8 4711}".
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                Dim8.Add("8 " & Voucher.Account)
                ' This WriteLine overload formats its arguments itself. The "0.##" pattern drops
                ' trailing zeros and rounds to two decimals, so 1234.50 is written as "1234.5" and
                ' 99.999 as "100".
                sw.WriteLine("#TRANS {0} {1} {2} {3} {4}", 1510, "{" & Join(Dim8.ToArray, " ") & "}", Voucher.Amount.ToString("0.##", nf), Voucher.VoucherDate.ToString("yyyyMMdd"), QuoteFieldSie(Voucher.Description))
            Else
                ' Any other row keeps its own account number as the #TRANS account; no dimension 8
                ' entry is added.
                sw.WriteLine("#TRANS {0} {1} {2} {3} {4}", Voucher.Account, "{" & Join(Dim8.ToArray, " ") & "}", Voucher.Amount.ToString("0.##", nf), Voucher.VoucherDate.ToString("yyyyMMdd"), QuoteFieldSie(Voucher.Description))
            End If
        Next
        ' Closes the last open block. With an empty list, no #VER was ever opened and only the
        ' header lines are written.
        If LastVoucher >= 0 Then
            sw.WriteLine("}")
        End If
        sw.Close()
        ' Returns the path with the .SI extension, not the argument as it was passed in.
        Return FileName
    End Function
#End Region


#Region " Export Vismae-Enterprise "
    ''' <summary>
    ''' Produces a semicolon-separated file with a decimal comma and 20 fields per row, written in
    ''' code page 1252. Each row that is kept becomes exactly one line.
    ''' </summary>
    Private Shared Function VismaEnterpriseToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        ' The extension is forced to .csv, and the changed path is returned.
        FileName = System.IO.Path.ChangeExtension(FileName, ".csv")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        Dim nf As New System.Globalization.NumberFormatInfo
        nf.NumberDecimalDigits = 2
        nf.NumberDecimalSeparator = ","
        nf.NumberGroupSeparator = String.Empty
        nf.NegativeSign = "-"


        For Each Voucher In Vouchers
            ' Rows are skipped when VatCode is negative or when Amount rounds to 0 at two
            ' decimals, rounding halves away from zero. So 0.004 is dropped and 0.005 is kept. The
            ' test uses Amount, while the written amount is BrtoAmount.
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            Dim row As New List(Of String)

            ' Fields 1 to 6 are the account, department, project, two empty fields and the object.
            ' Numbers are converted to text as they are, so a missing department or project is
            ' written as "0", not as an empty field.
            row.Add(Voucher.Account)
            row.Add(Voucher.Department)
            row.Add(Voucher.Project)
            row.Add(String.Empty)
            row.Add(String.Empty)
            row.Add(Voucher.AcObject)
            row.Add(String.Empty) '7
            row.Add(String.Empty) '8
            row.Add(String.Empty) '9
            row.Add(String.Empty) '10
            ' Field 11. The "n" format with this nf gives two decimals, a comma and no grouping:
            ' 1234.5 becomes "1234,50" and -12 becomes "-12,00".
            row.Add(Voucher.BrtoAmount.ToString("n", nf))
            row.Add(Voucher.Description)
            row.Add(Voucher.VoucherNo)
            ' Field 14, the VAT code. A positive VatCode takes the cached Vat entry's
            ' ExternalVatCode, falling back to "801" when that is empty. VatCode 0 takes
            ' FreeVatCode, or "0" when that is empty.
            If Voucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    row.Add(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                Else

                    row.Add("801")
                End If
            Else
                If Voucher.FreeVatCode <> String.Empty Then
                    row.Add(Voucher.FreeVatCode)
                Else
                    row.Add(0)
                End If
            End If
            ' Fields 15 to 19. Customer rows repeat the account, then fill in a reference, a
            ' voucher date and a due date, ending with "K". Other rows write five empty fields, so
            ' every line has the same number of columns.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                row.Add(Voucher.Account)
                ' Preference order: an invoice number alone, then the voucher number with the
                ' voucher and due dates (both ddMMyyyy), then nothing.
                If Voucher.InvoiceNo > 0 Then
                    row.Add(Voucher.InvoiceNo)
                    row.Add(String.Empty)
                    row.Add(String.Empty)
                    row.Add("K")
                ElseIf Voucher.DueDate.HasValue Then
                    row.Add(Voucher.VoucherNo)
                    row.Add(Voucher.VoucherDate.ToString("ddMMyyyy"))
                    row.Add(Voucher.DueDate.Value.ToString("ddMMyyyy"))
                    row.Add("K")
                Else
                    row.Add(String.Empty)
                    row.Add(String.Empty)
                    row.Add(String.Empty)
                    row.Add("K")
                End If
            Else
                row.Add(String.Empty)
                row.Add(String.Empty)
                row.Add(String.Empty)
                row.Add(String.Empty)
                row.Add(String.Empty)
            End If
            ' Field 20, the voucher date as ddMMyyyy.
            row.Add(Voucher.VoucherDate.ToString("ddMMyyyy"))
            ' MakeCsv joins the fields using the ";" separator.
            sw.WriteLine(MakeCsv(row, ";"c))
        Next
        sw.Close()
        Return FileName
    End Function
#End Region

#Region " Export Agresso "
    ''' <summary>
    ''' Writes one fixed-width record per kept row. Every field is padded to the width noted in its
    ''' trailing comment (field number, name, width), so the position of each field depends on the
    ''' exact width of everything written before it.
    ''' </summary>
    Private Shared Function AgressoToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher), ByVal client As String, ByVal batch As Integer) As String

        Dim setup As New Setup
        ' The file name is built as client + today's yyyyMMdd + the original base name + ".gl7",
        ' in the same folder. For example, client "X1" and "C:\exp\batch.txt" give "C:\exp\X1",
        ' then the date, then "batch.gl7".
        FileName = Path.Combine(System.IO.Path.GetDirectoryName(FileName), client & Now.ToString("yyyyMMdd") & System.IO.Path.GetFileNameWithoutExtension(FileName) & ".gl7")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        'Vouchers
        For Each Voucher In Vouchers
            ' The same skip rule as the other exporters: a negative VatCode, or an Amount that
            ' rounds to 0 at two decimals.
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For

            ' PadRight only pads and never truncates, so each value must fit its width. A longer
            ' value pushes every later field in the record to the right.
            sw.Write(batch.ToString.PadRight(25))                           '001; ;N;(N)	Journalnr	25
            sw.Write("KP".PadRight(25))                                     '002; ;N;	Valørnr	25
            ' Customer rows use the credit note or invoice type depending on the sign of Amount,
            ' with base type "AR" and account 1500. Other rows use the general type, "GL" and
            ' their own account. The "AR" and "GL" literals are exactly 2 characters, which
            ' matches field 4's width.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                If Voucher.Amount < 0 Then
                    sw.Write(setup.VoucherTypeCreditNote.PadRight(25))          '003; ;Y;	Fakturatype	25
                Else
                    sw.Write(setup.VoucherTypeInvoice.PadRight(25))             '003; ;Y;	Fakturatype	25
                End If
                sw.Write("AR")                                              '004; ;N;	Fakturabasistype	2
                sw.Write(client.PadRight(25))                               '005; ;N;	Fakturabasisnr	25
                sw.Write(1500.ToString.PadRight(25))                        '006; ;N;	Kontonr	25
            Else
                sw.Write(setup.VoucherTypeGeneral.PadRight(25))             '003; ;Y;	Fakturatype	25
                sw.Write("GL")                                              '004; ;N;	Fakturabasistype	2
                sw.Write(client.PadRight(25))                               '005; ;N;	Fakturabasisnr	25
                sw.Write(Voucher.Account.ToString.PadRight(25))            '006; ;N;	Kontonr	25
            End If
            ' A dimension of 0 or less becomes 25 spaces, so the field keeps its width while
            ' staying empty.
            sw.Write(If(Voucher.Department > 0, Voucher.Department.ToString.PadRight(25), Space(25)))           '007; ;N;	Ansvar	25
            sw.Write(If(Voucher.Project > 0, Voucher.Project.ToString.PadRight(25), Space(25)))                 '008; ;N;	Prosjekt	25
            sw.Write(If(Voucher.AcObject > 0, Voucher.AcObject.ToString.PadRight(25), Space(25)))               '009; ;N;	Aktivitet	25
            sw.Write(Space(25))                 '010; ;N;	Plassering	25
            sw.Write(Space(25))                 '011; ;N;	Produkt	25
            sw.Write(Space(25))                 '012; ;N;	Motpartnr	25
            sw.Write(Space(25))                 '013; ;N;	M.AVD	25
            sw.Write(Space(25))                 '014; ;N;	M.prosjekt	25
            ' Field 15 is resolved in this order: the cached ExternalVatCode; otherwise the
            ' internal VatCode number itself; for VatCode 0, FreeVatCode; otherwise "0".
            If Voucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    sw.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.PadRight(25))          '015; ; ;	Avgiftskode	25
                Else
                    sw.Write(Voucher.VatCode.ToString.PadRight(25))          '015; ; ;	Avgiftskode	25
                End If
            Else
                If Not Voucher.FreeVatCode = String.Empty Then
                    sw.Write(Voucher.FreeVatCode.PadRight(25))          '015; ; ;	Avgiftskode	25
                Else
                    sw.Write("0".PadRight(25))          '015; ; ;	Avgiftskode	25
                End If
            End If
            sw.Write(Space(25))                 '016; ;N;	Intern referanse	25
            ' With no currency set, "NOK" is written and the currency amount is simply the local
            ' BrtoAmount. Otherwise the row's currency code and CurrencyAmount are used.
            If String.IsNullOrWhiteSpace(Voucher.Currency) Then
                sw.Write("NOK".PadRight(25))        '017; ;N;	Valutakode	25
                sw.Write(Space(2))                  '018; ;N;	Agressonr	2
                ' Amounts are written in hundredths, as 20 characters with leading zeros; a
                ' negative value uses its minus sign as the first of the 20 characters. For
                ' example, 1234.56 becomes "00000000000000123456" and -1234.56 becomes
                ' "-0000000000000123456".
                sw.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000"))                  '019; ;N;	Valutabeløp	20
            Else
                sw.Write(Voucher.Currency.PadRight(25))        '017; ;N;	Valutakode	25
                sw.Write(Space(2))                  '018; ;N;	Agressonr	2
                sw.Write((Voucher.CurrencyAmount * 100).ToString("00000000000000000000;-0000000000000000000"))                  '019; ;N;	Valutabeløp	20
            End If
            ' Field 20 always carries the local BrtoAmount, even when field 19 holds a foreign
            ' currency amount.
            sw.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000"))                  '020; ;N;	Beløp lokal valuta	20
            sw.Write(Space(11))    '021; ;N;	Forfallsdat	11
            sw.Write(Space(20))                                                             '022; ;N;	Kurs	20
            sw.Write("00000000000000000000")                                                '023; ;N;	Rest valutabeløp	20
            sw.Write("00000000000000000000")                                                '024; ;N;	Rest lokal valuta	20
            ' The description is padded to 255 characters, the width of the text field.
            sw.Write(Voucher.Description.PadRight(255))                                     '025; ;N;	Tekst	255
            ' Dates are written as 8 characters in yyyyMMdd form.
            sw.Write(Voucher.VoucherDate.ToString("yyyyMMdd"))                              '026; ;N;	Dato	11
            sw.Write(Voucher.VoucherDate.ToString("yyyyMMdd"))                              '027; ;N;	Transaksjonsdato	11
            sw.Write(Voucher.VoucherNo.ToString.PadRight(15))                               '028; ;N;	Bilagsnr	15
            sw.Write(Space(6))                                                              '029; ;N;	Rutine for posteringer	6
            sw.Write(Space(1))                                                              '030; ;N;	Bilagskilde	1
            sw.Write(Voucher.VoucherNo.ToString.PadRight(100))                               '031; ;N;	Fakturanr	100
            sw.Write(Space(255))                                                            '032; ;N;	Addresse	255
            ' Both branches write 8 characters, so a missing due date does not shift later fields.
            If Voucher.DueDate.HasValue Then
                sw.Write(Voucher.DueDate.Value.ToString("yyyyMMdd"))                        '033; ;N;	Forfallsdato	11
            Else
                sw.Write(Space(8))                                                          '033; ;N;	Forfallsdato	11
            End If
            sw.Write(Space(8))                                                              '034; ;N;	Diverse utvidelser	11
            sw.Write("00000000000000000000")                                                '035; ;N;	Adresse korriger	20
            sw.Write(Space(25))                                                             '036; ;N;	Faste kostnadsforord	25
            sw.Write(Space(15))                                                             '037; ;N;	Kostnadsbaerere	15
            ' An empty or whitespace-only KidCode becomes 27 spaces; any other value is padded to
            ' 27.
            If String.IsNullOrWhiteSpace(Voucher.KidCode) Then
                sw.Write(Space(27))                                                         '038; ;N;	Kid	27
            Else
                sw.Write(Voucher.KidCode.PadRight(27))                                            '038; ;N;	Kid	27
            End If
            sw.Write(Space(2))                                                             '039; 	Kontrollkonto	2
            sw.Write(Space(1))                                                             '040; ;N;	PEPPOL	1
            ' Customer rows write "R" followed by the account padded to 25. Other rows write 26
            ' spaces, so both branches are the same length.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                sw.Write("R")
                sw.Write(Voucher.Account.ToString.PadRight(25))                                                             '041; ;N;	Ref.bilagskilde	1
            Else
                sw.Write(Space(1))
                sw.Write(Space(25))                                                             '041; ;N;	Ref.bilagskilde	1
            End If
            sw.Write(Space(1))                                                             '041; ;N;	Ref.bilagskilde	1
            sw.Write(Space(15))                                                             '042; ;N;	Ref.bilagsnr	15
            sw.Write(Space(9))                                                             '043; ;N;	Ref.bilagslinje	9
            sw.Write(Space(25))                                                             '044; ;N;	Ref.ansvar	25
            sw.Write(Space(25))                                                             '045; ;N;	Ref.prosjekt	25
            sw.Write(Space(25))                                                             '047; ;N;	Ref.aktivitet	25
            sw.Write(Space(255))                                                            '047; ;N;	Reskontrotekst	255
            sw.Write(Space(160))                                                            '048; ;N;	KID 	50
            sw.Write(Space(40))                                                             '049; ;N;	Ref.fakturanr	40
            sw.Write(Space(40))                                                             '050; ;N;	F.faktura[Date]	40
            sw.Write(Space(35))                                                             '051; ;N;	F.faktura[Time]	35
            sw.Write(Space(2))                                                             '052; ;N;	Hover Nr.	2
            sw.Write(Space(25))                                                             '053; ;N;	Rammenr.	25
            sw.Write(Space(15))                                                             '054; ;N;	Kreditkort	15
            sw.Write(Space(3))                                                             '055; ;N;	Kreditkort	3
            sw.Write(Space(25))                                                             '056; ;N;	Ytelsesdato	25
            sw.Write("00000000000000000000")                                                '057; ;N;	Omsettning	20
            sw.Write("00000000000000000000")                                                '058; ;N;	Rest-Belop Programmert	20
            sw.Write(Space(4))                                                             '059; ;N;	Rest-Belop Varenummer	4 'EDB
            sw.Write(Space(3))                                                             '060; ;N;	Rest-Belop Enhet	3
            sw.Write(Space(2))                                                             '061; ;N;	Sommer Programmert	2
            sw.Write(Space(13))                                                             '062; ;N;	Sommer Varenummer	13
            sw.Write(Space(11))                                                             '063; ;N;	Sommer Produser	11
            sw.Write(Space(15))                                                             '064; ;N;	Sommer Kunde	15
            sw.Write(Space(2))                                                             '065; ;N;	Sommer Enhet	2
            ' The record is finished only here; every field before it was written without a line
            ' break.
            sw.WriteLine()
        Next
        sw.Close()
        Return FileName
    End Function


    ''' <summary>
    ''' Same record layout and skip rule as AgressoToDisk, with several differences: the second
    ''' field is "BI", and a customer row is only treated as a receivable when its Customer is set.
    ''' Missing dimensions are written as "0" instead of spaces, and the fields around the
    ''' dimensions are ordered differently.
    ''' </summary>
    Private Shared Function AgressoToDiskSpesial(ByVal FileName As String, ByVal Vouchers As List(Of Voucher), ByVal client As String, ByVal batch As Integer) As String

        Dim setup As New Setup
        ' The file name is built exactly as in AgressoToDisk, so exporting both variants for the
        ' same client on the same day targets the same path.
        FileName = Path.Combine(System.IO.Path.GetDirectoryName(FileName), client & Now.ToString("yyyyMMdd") & System.IO.Path.GetFileNameWithoutExtension(FileName) & ".gl7")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        'Vouchers
        For Each Voucher In Vouchers
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For

            sw.Write(batch.ToString.PadRight(25))                           '001; ;N;(N)	Journalnr	25
            sw.Write("BI".PadRight(25))                                     '002; ;N;	Valørnr	25

            ' A customer-type row without a Customer object falls to the "GL" branch and is posted
            ' to its own account instead of 1500.
            If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Not Voucher.Customer Is Nothing Then
                If Voucher.Amount < 0 Then
                    sw.Write(setup.VoucherTypeCreditNote.PadRight(25))          '003; ;Y;	Fakturatype	25
                Else
                    sw.Write(setup.VoucherTypeInvoice.PadRight(25))             '003; ;Y;	Fakturatype	25
                End If
                sw.Write("AR")                                              '004; ;N;	Fakturabasistype	2
                sw.Write(client.PadRight(25))                               '005; ;N;	Fakturabasisnr	25
                sw.Write(1500.ToString.PadRight(25))                        '006; ;N;	Kontonr	25
            Else
                sw.Write(setup.VoucherTypeGeneral.PadRight(25))             '003; ;Y;	Fakturatype	25
                sw.Write("GL")                                              '004; ;N;	Fakturabasistype	2
                sw.Write(client.PadRight(25))                               '005; ;N;	Fakturabasisnr	25
                sw.Write(Voucher.Account.ToString.PadRight(25))            '006; ;N;	Kontonr	25
            End If
            ' A missing dimension gives "0" padded to 25 rather than blanks.
            sw.Write(If(Voucher.Department > 0, Voucher.Department.ToString.PadRight(25), 0.ToString.PadRight(25)))           '007; ;N;	Ansvar	25
            sw.Write(If(Voucher.Project > 0, Voucher.Project.ToString.PadRight(25), 0.ToString.PadRight(25)))                 '008; ;N;	Prosjekt	25
            ' Here a blank 25-character field sits between project and object, and only four blank
            ' 25-character fields surround the dimensions, where AgressoToDisk writes five. As a
            ' result, every field from the VAT code onward starts 25 characters earlier than in
            ' that variant.
            sw.Write(Space(25))                                 '010; ;N;	Plassering	25
            sw.Write(If(Voucher.AcObject > 0, Voucher.AcObject.ToString.PadRight(25), 0.ToString.PadRight(25)))               '009; ;N;	Aktivitet	25
            sw.Write(Space(25))                 '011; ;N;	Produkt	25
            sw.Write(Space(25))                 '012; ;N;	Motpartnr	25
            sw.Write(Space(25))                 '013; ;N;	M.AVD	25
            ' Same VAT code fallback order as AgressoToDisk.
            If Voucher.VatCode > 0 Then
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    sw.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.PadRight(25))          '015; ; ;	Avgiftskode	25
                Else
                    sw.Write(Voucher.VatCode.ToString.PadRight(25))          '015; ; ;	Avgiftskode	25
                End If
            Else
                If Not Voucher.FreeVatCode = String.Empty Then
                    sw.Write(Voucher.FreeVatCode.PadRight(25))          '015; ; ;	Avgiftskode	25
                Else
                    sw.Write("0".PadRight(25))          '015; ; ;	Avgiftskode	25
                End If
            End If
            sw.Write(Space(25))                 '016; ;N;	Intern referanse	25
            ' Currency handling and the hundredths amount format are identical to AgressoToDisk.
            If String.IsNullOrWhiteSpace(Voucher.Currency) Then
                sw.Write("NOK".PadRight(25))        '017; ;N;	Valutakode	25
                sw.Write(Space(2))                  '018; ;N;	Agressonr	2
                sw.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000"))                  '019; ;N;	Valutabeløp	20
            Else
                sw.Write(Voucher.Currency.PadRight(25))        '017; ;N;	Valutakode	25
                sw.Write(Space(2))                  '018; ;N;	Agressonr	2
                sw.Write((Voucher.CurrencyAmount * 100).ToString("00000000000000000000;-0000000000000000000"))                  '019; ;N;	Valutabeløp	20
            End If
            sw.Write((Voucher.BrtoAmount * 100).ToString("00000000000000000000;-0000000000000000000"))                  '020; ;N;	Beløp lokal valuta	20

            sw.Write(Space(11))    '021; ;N;	Forfallsdat	11
            sw.Write(Space(20))                                                             '022; ;N;	Kurs	20
            sw.Write("00000000000000000000")                                                '023; ;N;	Rest valutabeløp	20
            sw.Write("00000000000000000000")                                                '024; ;N;	Rest lokal valuta	20
            sw.Write(Voucher.Description.PadRight(255))                                     '025; ;N;	Tekst	255
            sw.Write(Voucher.VoucherDate.ToString("yyyyMMdd"))                              '026; ;N;	Dato	11
            sw.Write(Voucher.VoucherDate.ToString("yyyyMMdd"))                              '027; ;N;	Transaksjonsdato	11
            sw.Write(Voucher.VoucherNo.ToString.PadRight(15))                               '028; ;N;	Bilagsnr	15
            sw.Write(Space(6))                                                              '029; ;N;	Rutine for posteringer	6
            sw.Write(Space(1))                                                              '030; ;N;	Bilagskilde	1
            sw.Write(Voucher.VoucherNo.ToString.PadRight(100))                               '031; ;N;	Fakturanr	100
            sw.Write(Space(255))                                                            '032; ;N;	Addresse	255
            ' Both branches write 8 characters, keeping the later fields aligned.
            If Voucher.DueDate.HasValue Then
                sw.Write(Voucher.DueDate.Value.ToString("yyyyMMdd"))                        '033; ;N;	Forfallsdato	11
            Else
                sw.Write(Space(8))                                                          '033; ;N;	Forfallsdato	11
            End If
            sw.Write(Space(8))                                                              '034; ;N;	Diverse utvidelser	11
            sw.Write("00000000000000000000")                                                '035; ;N;	Adresse korriger	20
            sw.Write(Space(25))                                                             '036; ;N;	Faste kostnadsforord	25
            sw.Write(Space(15))                                                             '037; ;N;	Kostnadsbaerere	15
            If String.IsNullOrWhiteSpace(Voucher.KidCode) Then
                sw.Write(Space(27))                                                         '038; ;N;	Kid	27
            Else
                sw.Write(Voucher.KidCode.PadRight(27))                                            '038; ;N;	Kid	27
            End If
            sw.Write(Space(2))                                                             '039; 	Kontrollkonto	2
            sw.Write(Space(1))                                                             '040; ;N;	PEPPOL	1
            ' This uses the same test as the header branch, so "R" and the account appear only on
            ' rows that were exported as "AR".
            If Voucher.AccountType = AccountTypeEnum.Customer AndAlso Not Voucher.Customer Is Nothing Then
                sw.Write("R")
                sw.Write(Voucher.Account.ToString.PadRight(25))                                                             '041; ;N;	Ref.bilagskilde	1
            Else
                sw.Write(Space(1))
                sw.Write(Space(25))                                                             '041; ;N;	Ref.bilagskilde	1
            End If
            sw.Write(Space(1))                                                             '041; ;N;	Ref.bilagskilde	1
            sw.Write(Space(15))                                                             '042; ;N;	Ref.bilagsnr	15
            sw.Write(Space(9))                                                             '043; ;N;	Ref.bilagslinje	9
            sw.Write(Space(25))                                                             '044; ;N;	Ref.ansvar	25
            sw.Write(Space(25))                                                             '045; ;N;	Ref.prosjekt	25
            sw.Write(Space(25))                                                             '047; ;N;	Ref.aktivitet	25
            sw.Write(Space(255))                                                            '047; ;N;	Reskontrotekst	255
            sw.Write(Space(160))                                                            '048; ;N;	KID 	50
            sw.Write(Space(40))                                                             '049; ;N;	Ref.fakturanr	40
            sw.Write(Space(40))                                                             '050; ;N;	F.faktura[Date]	40
            sw.Write(Space(35))                                                             '051; ;N;	F.faktura[Time]	35
            sw.Write(Space(2))                                                             '052; ;N;	Hover Nr.	2
            sw.Write(Space(25))                                                             '053; ;N;	Rammenr.	25
            sw.Write(Space(15))                                                             '054; ;N;	Kreditkort	15
            sw.Write(Space(3))                                                             '055; ;N;	Kreditkort	3
            sw.Write(Space(25))                                                             '056; ;N;	Ytelsesdato	25
            sw.Write("00000000000000000000")                                                '057; ;N;	Omsettning	20
            sw.Write("00000000000000000000")                                                '058; ;N;	Rest-Belop Programmert	20
            sw.Write(Space(4))                                                             '059; ;N;	Rest-Belop Varenummer	4 'EDB
            sw.Write(Space(3))                                                             '060; ;N;	Rest-Belop Enhet	3
            sw.Write(Space(2))                                                             '061; ;N;	Sommer Programmert	2
            sw.Write(Space(13))                                                             '062; ;N;	Sommer Varenummer	13
            sw.Write(Space(11))                                                             '063; ;N;	Sommer Produser	11
            sw.Write(Space(15))                                                             '064; ;N;	Sommer Kunde	15
            sw.Write(Space(2))                                                             '065; ;N;	Sommer Enhet	2
            ' Ends the record.
            sw.WriteLine()
        Next
        sw.Close()
        Return FileName
    End Function
#End Region

#Region " Export Maritech "
    ''' <summary>
    ''' Produces a semicolon-separated file with a decimal point, 13 fields per kept row, written in
    ''' code page 1252 with a .csv extension.
    ''' </summary>
    Private Shared Function MaritechToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
        Dim setup As New Setup
        FileName = System.IO.Path.ChangeExtension(FileName, ".csv")
        Dim sw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        Dim nf As New System.Globalization.NumberFormatInfo
        nf.NumberDecimalDigits = 2
        nf.NumberDecimalSeparator = "."
        nf.NumberGroupSeparator = String.Empty
        nf.NegativeSign = "-"

        For Each Voucher In Vouchers
            ' The same skip rule as the other exporters, which also means a VatCode reaching the
            ' VAT branch below is always 0 or positive.
            If Voucher.VatCode < 0 OrElse Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) = 0 Then Continue For
            Dim row As New List(Of String)

            ' The first fields are the voucher number and the voucher date written twice as
            ' dd.MM.yyyy, followed by the series.
            row.Add(Voucher.VoucherNo)                    'sNumber	int65502
            row.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy"))         'dVouchDate	datetime
            row.Add(Voucher.VoucherDate.ToString("dd.MM.yyyy"))         'dDate	datetime
            ' The series follows the same rule as the Agresso exporters: for customer rows, the
            ' sign of Amount picks credit note or invoice; all other rows get the general series.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                If Voucher.Amount < 0 Then
                    row.Add(setup.VoucherTypeCreditNote)      'sType	smallint
                Else
                    row.Add(setup.VoucherTypeInvoice)         'sType	smallint
                End If
            Else
                row.Add(setup.VoucherTypeGeneral)         'sType	smallint
            End If

            row.Add(Voucher.Description)                   'sDescrip	varchar65502
            ' The Debit and Credit values are written as they stand.
            row.Add(Voucher.Debit)             'sDebit	smallint
            row.Add(Voucher.Credit)            'sCredit	int65502
            ' VatCode 0 writes FreeVatCode, or 0 when it is empty. A positive code uses the cached
            ' ExternalVatCode when there is one.
            If Voucher.VatCode = 0 Then
                If String.IsNullOrEmpty(Voucher.FreeVatCode) Then
                    row.Add(0)
                Else
                    row.Add(Voucher.FreeVatCode)
                End If
            Else
                If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
                    row.Add(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
                Else

                    ' Without an external code, the code is chosen from the cached VAT percentage.
                    ' 6 to 10 maps to 6, and 13 to 17 maps to 5. Anything else maps to 4, so 8
                    ' becomes 6, 15 becomes 5, and both 25 and 11 become 4.
                    Dim p As Decimal = Cache(Of Vat).GetID(Voucher.VatCode).Percentage
                    If p >= 6 AndAlso p <= 10 Then
                        row.Add(6)
                    ElseIf p >= 13 AndAlso p <= 17 Then
                        row.Add(5)
                    Else
                        row.Add(4)
                    End If
                End If
            End If
            ' The amount comes from AccountingBrtoAmount, not BrtoAmount. The "n" format with this
            ' nf gives two decimals and a point, so 1234.5 becomes "1234.50".
            row.Add(Voucher.AccountingBrtoAmount.ToString("n", nf))              'dAmount	numeric 19,5
            ' The KID is only written when a due date exists; a null KidCode becomes an empty
            ' field. Without a due date, both fields are left empty.
            If Voucher.DueDate.HasValue Then
                row.Add(Voucher.DueDate.Value.ToString("dd.MM.yyyy"))
                row.Add(If(Voucher.KidCode, String.Empty))
            Else
                row.Add(String.Empty)
                row.Add(String.Empty)
            End If
            ' Department and project are written only when greater than 0, so "none" becomes an
            ' empty field here rather than "0".
            If Voucher.Department > 0 Then
                row.Add(Voucher.Department) 'DepartmentNo int
            Else
                row.Add(String.Empty)
            End If
            If Voucher.Project > 0 Then
                row.Add(Voucher.Project)
            Else
                row.Add(String.Empty)
            End If
            '13 fields
            sw.WriteLine(MakeFields(row, ";"c, """',"))
        Next
        ' Closes the writer and returns the .csv path.
        sw.Close()
        Return FileName
    End Function
#End Region


End Class
