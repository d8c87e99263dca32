Imports System.Globalization
Imports PELLANOR

Partial Public Class ElectronicVouchers

#Region "Exported to Businessworld"

 Private Shared Function BusinessVouchersToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher), ByVal Heading As String, ByVal FirmNo As String) As String
   Dim objWriter As System.IO.StreamWriter
   Dim objVoucher As Voucher
   Dim objSetup As New Setup

   ' This is called once before any voucher is written, since the loop below looks up a currency
   ' for every line.
   RefreshCurrencies()
   ' Any existing extension is replaced, e.g. "export.dat" becomes "export.txt". FileName is
   ' passed ByVal, so the caller learns the final path only from the return value.
   FileName = System.IO.Path.ChangeExtension(FileName, ".txt")
   ' An existing file is overwritten (append is False), and the text is written in code page
   ' 1252.
   objWriter = New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

   ' FIRM_BEGIN and FIRM_END use the same FirmNo test, so both appear or neither does. Nothing
   ' and an empty string both skip them.
   If Not String.IsNullOrEmpty(FirmNo) Then
     objWriter.WriteLine("@FIRM_BEGIN(" & FirmNo & ")")
   End If

   objWriter.WriteLine("@IMPORT_METHOD(1)")
   objWriter.WriteLine("@Actor (=CustNo, Nm, Ad1, Ad2, PNo, PArea, Phone)")

   ' Each customer number gets one @Actor record, even when many vouchers refer to it. All actors
   ' are written before the @IMPORT_METHOD(3) voucher section.
   Dim CustomerList As New List(Of Integer)
   For Each objVoucher In Vouchers
     If Not objVoucher.Customer Is Nothing Then
       If Not CustomerList.Contains(objVoucher.Customer.CustomerNo) Then
         objWriter.Write(Chr(34))
         objWriter.Write(objVoucher.Customer.CustomerNo)
         objWriter.Write(Chr(34) & " " & Chr(34))
         ' Double quotes inside a value become apostrophes, since a quote would end the field
         ' early. Name, both address lines, zip, city and telephone must not be Nothing, because
         ' Replace is called on each.
         objWriter.Write(objVoucher.Customer.Name.Replace(Chr(34), "'"))
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.Customer.MailingAddress.Replace(Chr(34), "'"))
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.Customer.MailingAddress2.Replace(Chr(34), "'"))
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.Customer.MailingZip.Replace(Chr(34), "'"))
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.Customer.MailingCity.Replace(Chr(34), "'"))
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.Customer.Telephone.Replace(Chr(34), "'"))
         objWriter.Write(Chr(34))
         objWriter.WriteLine()

         CustomerList.Add(objVoucher.Customer.CustomerNo)
       End If
     End If
   Next


   ' Registrera transaktion i en verifikation
   objWriter.WriteLine("@IMPORT_METHOD(3)")
   objWriter.WriteLine("@WaBnd (ValDt)")

   ' Vouchers(0) needs at least one voucher. An empty list throws here, after the file has
   ' already been created and its first lines written. The whole batch takes the first voucher's
   ' date as ValDt.
   objWriter.WriteLine(Chr(34) & Vouchers(0).VoucherDate.ToString("yyyyMMdd") & Chr(34))


   ' In Visual Basic a Nothing string compares equal to String.Empty, so both give the default
   ' header. A custom Heading must still name the same 27 columns in the same order, because the
   ' rows below are always written in this fixed sequence.
   If Heading = String.Empty Then
     objWriter.WriteLine("@WaVo (VoNo, VoDt, ValDt, VoTp, Txt, DbAcCl, DbAcNo, DbTrnCl, DbTxCd, CrAcCl, CrAcNo, CrTrnCl, CrTxCd, Am, InvoNo, AgRef, PmtTrm, DueDt, CurAm, ExRt, R1, R2, R6, Cur, VatAm, TransSt, CID)")
   Else
     objWriter.WriteLine(Heading)
   End If


   For Each objVoucher In Vouchers
     ' Vouchers with a negative VatCode are written only when PostVat is set. Lines whose Amount
     ' rounds to zero at two decimals are dropped, e.g. 0.004. The test uses Amount, even though
     ' the Am column later writes AccountingAmount or AccountingBrtoAmount.
     If objSetup.PostVat OrElse objVoucher.VatCode >= 0 Then
       If Math.Round(objVoucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

         ' Every field is wrapped in double quotes, and fields are joined by the three characters
         ' quote, space, quote. Each row must therefore write exactly the 27 columns of the @WaVo
         ' header, in that order. One extra or missing separator shifts every later value into
         ' the wrong column.
         objWriter.Write(Chr(34))
         objWriter.Write(objVoucher.VoucherNo) 'VoNo  — Verifikationsnummer. Löpnummer.
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.VoucherDate.ToString("yyyyMMdd")) 'VoDt — Datum
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.VoucherDate.ToString("yyyyMMdd")) 'ValDt – Löpande valutadatum
         objWriter.Write(Chr(34) & " " & Chr(34))

         ' Kundreskontratransaktioner:
         '   KF Kundfaktura                 1   Används för registrering av kundfaktura.
         '   KK Kreditfaktura               5   Används för registrering av kundkreditering.
         '   KI Inbetalning                 7   Används för registrering av inbetalningar till kundreskontra. Används vid reglering och delreglering av kundfordran och kundkreditering.
         ' Leverantörsreskontratransaktioner
         '   LF Leverantörsfaktura          2   Används för registrering av leverantörsfaktura.
         '   LK Leverantörskreditfaktura    6   Används för registrering av leverantörskreditfaktura.
         '   LB Betalning till leverantör   8   Används för registrering bankhändelser till leverantörsreskontra. Används vid reglering och delreglering av leverantörsskuld och leverantörskreditering.
         ' Allmänna transaktioner
         '   BT Betaltransaktion            3   Används för registrering en betaltransaktion, tex POS-köp med privatkort, överföringar mellan bankkonton. Används vid reglering och delreglering av kundfordran, kundkredit, leverantörsskuld och leverantörskreditering. VoTp — Verifikationstyp.
         '   AT Allmän transaktion          4   Används för registrering av allmän transaktion. AT kan också användas vid reglering av kundfordringar, kundkredit, leverantörsskuld och leverantörskreditering (används dock ej om system med bankmedia är integrerad i affärssystemet).
         '   Bankhändelse                   9   Används vid registrering av bankhändelse. Bankhändelse skapas automatiskt via plusgiromedia. Används vid reglering och delreglering av kundfordran och kundkredit.
         ' Saldoposter
         '   Periodsaldopost               10   Används för registrering av saldopost för en period. Anges år och period.
         '   Årssaldopost                  11   Används för registrering av saldopost för ett år + ingående balans för år 0. Anges år.
         ' Inbetalningsredovisning
         '   IR Inbetalningsredovisning    13   Används för registrering av inbetalningsredovisning. Fullständig information kan överföras.
         If objVoucher.AccountType = AccountTypeEnum.Customer AndAlso objVoucher.VoucherType <> VoucherTypeEnum.SelviFenLine Then
           ' Amount cannot be zero here because zero lines were filtered out above, so a positive
           ' amount means invoice and a negative one means credit note. An empty or Nothing setup
           ' value falls back to the default type.
           If objVoucher.Amount < 0 Then
             If objSetup.VoucherTypeCreditNote = String.Empty Then
               objWriter.Write(12) ' VoTp – Verifikationstyp
             Else
               objWriter.Write(objSetup.VoucherTypeCreditNote)
             End If
           Else
             If objSetup.VoucherTypeInvoice = String.Empty Then
               objWriter.Write(11) ' VoTp – Verifikationstyp
             Else
               objWriter.Write(objSetup.VoucherTypeInvoice)
             End If
           End If
         Else
           If objSetup.VoucherTypeGeneral = String.Empty Then
             objWriter.Write(6) ' VoTp – Verifikationstyp
           Else
             objWriter.Write(objSetup.VoucherTypeGeneral)
           End If
         End If
         objWriter.Write(Chr(34) & " " & Chr(34))

         ' Txt – Text/Beskrivning
         ' Fri text om högst 50 tecken. Observera att du i samband med registrerad bokföringstext kan använda en SQL-frågessats, som är identisk med den du använder vid registrering av en enskild transaktion. DbAcCl – Debiterat konto anges alltså med: TRX_DB_ACC_CLASS DbAcNo – Debiterat kontonummer Debiterat kontonummer anges med talnotering. DbTrnCl – Momskategori för det debiterade kontot Debiterad momskategori anges med talnotering (Se bilaga).
         ' Ex: 4 = Varken moms är redovisad eller ska redovisas.
         ' DbTxCd – Transaktionskoder för det debiterade kontot Observera att det inte kan anges momstransaktionskoder. Debiterad transaktionskod anges med talnotering (Se bilaga). Ex: 6 = Försäljningstransaktion. CrAcCl – Krediterat konto anges med: TRX_CR_ACC_CLASS. CrAcNo – Krediterat kontonummer. Krediterat kontonummer anges med talnotering.
         ' CrTrnCl – Momskategori för det krediterade kontot
         ' Krediterad momskategori anges med talnotering (Se bilaga).
         ' Ex: 5 = Utgående moms redovisas (Matchar normalt debiterad försäljningstransaktion)
         ' CrTxCd – Transaktionskoder för det krediterade kontot
         ' Observera att det inte kan anges momstransaktionskoder.
         ' Krediterad transaktionskod anges med talnotering (Se bilaga).
         ' Ex: 11 = Utgående momsredovisning av varuförsäljning 25%
         ' Am – Belopp i redovisningsvaluta.
         ' Fr o m BW 7.02 anges belopp med en ”.” som tusenavskiljare och ”,” som decimaltecken.
         objWriter.Write(objVoucher.Description.Replace(Chr(34), "'")) 'Txt – Text/Beskrivning
         objWriter.Write(Chr(34) & " " & Chr(34))

         ' A row is either a debit or a credit posting, and only Debit > 0 decides which. The
         ' chosen side fills its four columns and the other side's four are left empty. If both
         ' Debit and Credit are set, only Debit is written.
         If objVoucher.Debit > 0 Then
           If objVoucher.AccountType <> AccountTypeEnum.NotSet Then
             If objVoucher.AccountType = AccountTypeEnum.Customer Then
               objWriter.Write(1) 'DbAcCl – Debiterat konto anges alltså med: TRX_DB_ACC_CLASS
             Else
               objWriter.Write(3) 'DbAcCl – Debiterat konto anges alltså med: TRX_DB_ACC_CLASS
             End If
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(objVoucher.Debit) 'DbAcNo – Debiterat kontonummer
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(0) ' DbTrnCl – Momskategori för det debiterade kontot 
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(0) ' DbTxCd – Transaktionskoder för det debiterade kontot
           Else
             objWriter.Write(3) ' DbAcCl fixed 3
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(objVoucher.Debit) ' DbAcNo from voucher
             objWriter.Write(Chr(34) & " " & Chr(34))
             ' Only a positive VatCode is looked up in the Vat cache. Zero, and negative codes
             ' that pass the PostVat filter, fall through to FreeVatCode below.
             If objVoucher.VatCode > 0 Then
               objWriter.Write(1) ' DbTrnCl
               objWriter.Write(Chr(34) & " " & Chr(34))
               ' ExternalVatCode is written whole as the transaction code here. The Global export
               ' reads the same value as "account,code", so a value containing a comma lands here
               ' as one field with the comma in it.
               If Cache(Of Vat).GetID(objVoucher.VatCode).ExternalVatCode <> String.Empty Then
                 objWriter.Write(Cache(Of Vat).GetID(objVoucher.VatCode).ExternalVatCode) ' DbTxCd, Transaktionskoder för det debiterade kontot
               Else
                 objWriter.Write(3) ' Transaktionskod 3	Moms som ej ska redovisas	Debitera i konteringsraden. Momsbeloppet anges i Beloppskolumnen.
               End If
             Else
               ' With a VatCode of zero or below, FreeVatCode supplies the category and the
               ' transaction code. "5,11" writes 5 and 11, and a single value "11" writes
               ' category 2 with code 11. An empty or Nothing value writes 2 and 4. Only the
               ' first two comma parts are used.
               If objVoucher.FreeVatCode <> String.Empty Then
                 Dim VatArray() As String = objVoucher.FreeVatCode.Split(",")
                 If VatArray.Length = 1 Then
                   objWriter.Write(2)
                   objWriter.Write(Chr(34) & " " & Chr(34))
                   objWriter.Write(objVoucher.FreeVatCode)
                 Else
                   objWriter.Write(VatArray(0))
                   objWriter.Write(Chr(34) & " " & Chr(34))
                   objWriter.Write(VatArray(1))
                 End If
               Else
                 objWriter.Write(2)
                 objWriter.Write(Chr(34) & " " & Chr(34))
                 objWriter.Write(4)
               End If
             End If
           End If
           ' Empty credit fields
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           '      Kredit konto
         Else
           ' Empty debit fields
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           If objVoucher.AccountType <> AccountTypeEnum.NotSet Then
             If objVoucher.AccountType = AccountTypeEnum.Customer Then
               objWriter.Write(1) ' CrAcCl
             Else
               objWriter.Write(3) ' CrAcCl
             End If
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(objVoucher.Credit) ' CrAcNo from voucher
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(0) ' CrTrnCl
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(0) ' CrTxCd
           Else
             objWriter.Write(3) ' CrAcCl fixed 3
             objWriter.Write(Chr(34) & " " & Chr(34))
             objWriter.Write(objVoucher.Credit) ' CrAcNo, CrAcNr from voucher
             objWriter.Write(Chr(34) & " " & Chr(34))
             If objVoucher.VatCode > 0 Then
               objWriter.Write(1) ' CrTrnCl
               objWriter.Write(Chr(34) & " " & Chr(34))
               If Cache(Of Vat).GetID(objVoucher.VatCode).ExternalVatCode <> String.Empty Then
                 objWriter.Write(Cache(Of Vat).GetID(objVoucher.VatCode).ExternalVatCode) ' CrTxCd
               Else
                 objWriter.Write(3) ' Transaktionskod 3	Moms som ej ska redovisas	Debitera i konteringsraden. Momsbeloppet anges i Beloppskolumnen.
               End If
             Else
               If objVoucher.FreeVatCode <> String.Empty Then
                 Dim FreeVatCodeArray() As String = objVoucher.FreeVatCode.Split(",")
                 If FreeVatCodeArray.Length = 1 Then
                   objWriter.Write(2)
                   objWriter.Write(Chr(34) & " " & Chr(34))
                   objWriter.Write(objVoucher.FreeVatCode)
                 Else
                   objWriter.Write(FreeVatCodeArray(0))
                   objWriter.Write(Chr(34) & " " & Chr(34))
                   objWriter.Write(FreeVatCodeArray(1))
                 End If
               Else
                 objWriter.Write(2)
                 objWriter.Write(Chr(34) & " " & Chr(34))
                 objWriter.Write(4)
               End If
             End If
           End If
         End If

         objWriter.Write(Chr(34) & " " & Chr(34))
         'Am – Belopp i redovisningsvaluta.
         Dim DecimalFormat As New NumberFormatInfo()
         DecimalFormat.NumberDecimalDigits = 2
         DecimalFormat.NumberDecimalSeparator = "."
         DecimalFormat.NumberGroupSeparator = String.Empty
         DecimalFormat.NegativeSign = "-"
         If objSetup.PostVat Then
           objWriter.Write(objVoucher.AccountingAmount.ToString("n", DecimalFormat))
         Else
           objWriter.Write(objVoucher.AccountingBrtoAmount.ToString("n", DecimalFormat))
         End If
         objWriter.Write(Chr(34) & " " & Chr(34))

         'InvoNo – Fakturanummer
         'Anger fakturanummer.

         'AgRef – Referens

         'PmtTrm – Betalvillkor

         'DueDt – Förfallodatum
         'Anger förfallodatum och anges med talnotering åååå-mm-dd.
         ' This fields are for AR and AP transactions only – e.g. for payment on an invoice.
         If objVoucher.AccountType = AccountTypeEnum.Customer AndAlso objVoucher.VoucherType = VoucherTypeEnum.InvoicePaidCash Then 'Invoice
           objWriter.Write(objVoucher.InvoiceNo)
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(objVoucher.InvoiceNo)
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
         ElseIf objVoucher.AccountType = AccountTypeEnum.Customer And objVoucher.VoucherType <> VoucherTypeEnum.SelviFenLine Then ' Customer but not "Avstämningsrad"
           ' Other customer lines use VoucherNo as InvoNo and leave AgRef and PmtTrm empty. DueDt
           ' is filled only when DueDate has a value.
           objWriter.Write(objVoucher.VoucherNo)
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           objWriter.Write(Chr(34) & " " & Chr(34))
           If objVoucher.DueDate.HasValue Then
             objWriter.Write(objVoucher.DueDate.Value.ToString("yyyyMMdd"))
           End If
         Else
           ' Non-customer lines and SelviFenLine rows leave InvoNo, AgRef, PmtTrm and DueDt all
           ' empty.
           objWriter.Write(Chr(34) & " " & Chr(34)) ' 1 empty   
           objWriter.Write(Chr(34) & " " & Chr(34)) ' 2 empty   
           objWriter.Write(Chr(34) & " " & Chr(34)) ' 3 empty   
         End If
         objWriter.Write(Chr(34) & " " & Chr(34))

         'CurAm – Belopp i valutan i verifikationen
         If objVoucher.CurrencyAmount <> 0 Then
           '— Registrerat belopp i aktuell valuta anges med talnotering.
           objWriter.Write(objVoucher.AccountingCurrencyAmount.ToString("n", DecimalFormat))
         End If
         objWriter.Write(Chr(34) & " " & Chr(34))

         'ExRt – Växelkurs
         Dim Currency As Currency = GetCurrency(objVoucher.Currency)
         If Not Currency Is Nothing Then
           ' ExRt is Amount divided by CurrencyAmount, scaled by the currency's ExchangeUnit. For
           ' example Amount 1050, CurrencyAmount 100 and ExchangeUnit 100 give "1050.00".
           objWriter.Write((objVoucher.Amount / objVoucher.CurrencyAmount * Currency.ExchangeUnit).ToString("n", DecimalFormat)) 'ExRt – Växelkurs
         End If

         ' R1, R2 and R6 take Department, Project and AcObject, in that order.
         objWriter.Write(Chr(34) & " " & Chr(34))

         ' R1, R2 – Riktnummer

         'R6

         objWriter.Write(objVoucher.Department)
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(objVoucher.Project)
         objWriter.Write(Chr(34) & " " & Chr(34))

         objWriter.Write(objVoucher.AcObject)
         objWriter.Write(Chr(34) & " " & Chr(34))

         'Cur – Valuta
         '– Betecknas enligt ISO-standarden (3 positions).
         objWriter.Write(GetAccountingCurrencyCode(objVoucher.Currency))
         objWriter.Write(Chr(34) & " " & Chr(34))

         'VatAm – Momsbelopp
         '– Momsbeloppet anges med talnotering.
         objWriter.Write(Math.Abs(objVoucher.VatAmount).ToString("n", DecimalFormat))
         objWriter.Write(Chr(34) & " " & Chr(34))
         objWriter.Write(1) 'TransSt – Transaktionsställe

         'CID
         objWriter.Write(Chr(34) & " " & Chr(34))
         ' CID is the last column, so its closing quote follows directly with no separator.
         objWriter.Write(objVoucher.KidCode)
         objWriter.Write(Chr(34))
         objWriter.WriteLine()
       End If
     End If
   Next

   If Not String.IsNullOrEmpty(FirmNo) Then
     objWriter.WriteLine("@FIRM_END(" & FirmNo & ")")
   End If

   ' Closing flushes the buffered writer; the file is incomplete until this runs.
   objWriter.Close()

   Return FileName

 End Function

#End Region

#Region "Exported to Global"
 ''' <summary>
 ''' Writes the Global CSV export, one line per kept voucher line with the customer columns
 ''' appended. FileName is ByRef, so the caller's variable gets the final path as well as the
 ''' return value. dateFormat applies to both voucher and due dates. An empty list gives an empty
 ''' file.
 ''' </summary>
 Private Shared Function GlobalVouchersToDisk(ByRef FileName As String, ByVal Vouchers As List(Of Voucher), Optional dateFormat As String = "ddMMyy", Optional ExtendedFormat As Boolean = False) As String
   Dim objWriter As System.IO.StreamWriter
   Dim objVoucher As Voucher
   Dim objSetup As New Setup
   Dim PostToAccount As String
   Dim objVatCode As String

   If ExtendedFormat Then
     ' Extended files get their own name, e.g. "vouchers.dat" becomes
     ' "vouchers.ExtendedFormat.csv", so they do not overwrite a standard export of the same base
     ' name.
     FileName = System.IO.Path.ChangeExtension(FileName, "ExtendedFormat.csv")
   Else
     FileName = System.IO.Path.ChangeExtension(FileName, ".csv")
   End If

   objWriter = New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

   Dim DecimalFormat As New NumberFormatInfo()
   DecimalFormat.NumberDecimalDigits = 2
   DecimalFormat.NumberDecimalSeparator = "."
   DecimalFormat.NumberGroupSeparator = String.Empty
   DecimalFormat.NegativeSign = "-"

   For Each objVoucher In Vouchers
     If objSetup.PostVat OrElse objVoucher.VatCode >= 0 Then
       If Math.Round(objVoucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
         ' Maps the VAT setting to a VAT code and a posting account. A value "a,b" from
         ' FreeVatCode or from the Vat's ExternalVatCode gives account a and code b. A single
         ' value gives that account with the default code. A blank value gives account 1 with the
         ' default code.
         If objVoucher.VatCode < 0 Then
           objVatCode = 5 ' Ingående
           PostToAccount = 1
         ElseIf objVoucher.VatCode = 0 Then
           ' For VatCode 0 the default code is 0. For example FreeVatCode "3,2" gives account 3
           ' and code 2, while "3" gives account 3 and code 0.
           If String.IsNullOrWhiteSpace(objVoucher.FreeVatCode) Then
             objVatCode = 0 ' Energi
             PostToAccount = 1
           Else
             Dim VatArray() As String = objVoucher.FreeVatCode.Split(",")
             If VatArray.Count = 1 Then
               objVatCode = 0 ' Energi
               PostToAccount = VatArray(0)
             Else
               objVatCode = VatArray(1)
               PostToAccount = VatArray(0)
             End If
           End If
         Else
           ' For a positive VatCode the default code is 1.
           If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(objVoucher.VatCode).ExternalVatCode) Then
             objVatCode = 1 ' Utgående
             PostToAccount = 1
           Else
             Dim VatArray() As String = Cache(Of Vat).GetID(objVoucher.VatCode).ExternalVatCode.Split(",")
             If VatArray.Count = 1 Then
               objVatCode = 1 ' Utgående
               PostToAccount = VatArray(0)
             Else
               objVatCode = VatArray(1)
               PostToAccount = VatArray(0)
             End If
           End If
         End If

         ' With PostVat on, the VAT code column is always 0, whatever the mapping above chose.
         ' PostToAccount is kept as mapped.
         If objSetup.PostVat Then
           objVatCode = 0 ' if we post vat we set the code to zero
         End If


         objWriter.Write(1)
         objWriter.Write(",")
         objWriter.Write(objVoucher.VoucherDate.ToString(dateFormat))
         objWriter.Write(",")
         objWriter.Write(objVoucher.VoucherNo)
         objWriter.Write(",")
         objWriter.Write(objVoucher.VoucherDate.ToString(dateFormat))
         objWriter.Write(",")

         ' Unlike the Businessworld export, SelviFenLine customer lines also get the invoice or
         ' credit note type here.
         If objVoucher.AccountType = AccountTypeEnum.Customer Then ' Kundfaktura		Use	AccountType Customer
           If objVoucher.Amount < 0 Then ' Kreditfaktura		Use	AccountType Customer and negative currency amount
             If objSetup.VoucherTypeCreditNote = String.Empty Then
               objWriter.Write(2)
             Else
               objWriter.Write(objSetup.VoucherTypeCreditNote)
             End If
           Else
             If objSetup.VoucherTypeInvoice = String.Empty Then
               objWriter.Write(1)
             Else
               objWriter.Write(objSetup.VoucherTypeInvoice)
             End If
           End If
         Else
           If objSetup.VoucherTypeGeneral = String.Empty Then
             objWriter.Write(1)
           Else
             objWriter.Write(objSetup.VoucherTypeGeneral)
           End If
         End If

         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Description & CChar(Chr(34)))
         objWriter.Write(",")
         
         objWriter.Write(objVoucher.Department)
         objWriter.Write(",")
         objWriter.Write(objVoucher.Project)
         objWriter.Write(",")

         objWriter.Write(objVoucher.Debit)
         objWriter.Write(",")
         objWriter.Write(objVoucher.Credit)
         objWriter.Write(",")
         objWriter.Write(objVatCode)
         objWriter.Write(",")

         ' An unknown currency writes 0 for currency code, rate and currency amount. Otherwise
         ' the rate is Amount divided by CurrencyAmount without ExchangeUnit, e.g. 1050 / 100
         ' gives "10.50". A zero CurrencyAmount writes a rate of 0.
         Dim Currency As Currency = GetCurrency(objVoucher.Currency)
         If Currency Is Nothing Then
           objWriter.Write(0)
           objWriter.Write(",")
           objWriter.Write(0)
           objWriter.Write(",")
           objWriter.Write(0)
         Else
           objWriter.Write(Currency.AccountingCurrencyCode)
           objWriter.Write(",")
           If objVoucher.CurrencyAmount <> 0 Then
             objWriter.Write((objVoucher.Amount / objVoucher.CurrencyAmount).ToString("n", DecimalFormat))
           Else
             objWriter.Write(0)
           End If
           objWriter.Write(",")

           objWriter.Write(objVoucher.AccountingCurrencyAmount.ToString("n", DecimalFormat))
         End If


         objWriter.Write(",")
         If objSetup.PostVat Then
           objWriter.Write(objVoucher.AccountingAmount.ToString("n", DecimalFormat))
         Else
           objWriter.Write(objVoucher.AccountingBrtoAmount.ToString("n", DecimalFormat))
         End If
         objWriter.Write(",")
         If objVoucher.InvoiceNo = 0 Then
           objWriter.Write(0)
         Else
           objWriter.Write(objVoucher.InvoiceNo)
         End If
         objWriter.Write(",")
         ' Without a DueDate the field is left empty between its commas.
         If objVoucher.DueDate.HasValue Then
           objWriter.Write(objVoucher.DueDate.Value.ToString(dateFormat))
         End If

         objWriter.Write(",")

         objWriter.Write(0)   ' Payment term code
         objWriter.Write(",")
         objWriter.Write(0)   ' Payment options code
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.KidCode & Chr(34)) ' OCR
         objWriter.Write(",")
         objWriter.Write(PostToAccount)
         objWriter.Write(",")
         objWriter.Write(0)   ' RP flag
         objWriter.Write(",")
         ' This writes two quote characters, an empty quoted string.
         objWriter.Write("""""")   ' Cost object code
         objWriter.Write(",")
         objWriter.Write(0)   '[11]
         objWriter.Write(",")
         objWriter.Write(0)   '[12]
         objWriter.Write(",")
         objWriter.Write(0)   '[13]
         objWriter.Write(",")
         objWriter.Write(0)   '[14]
         objWriter.Write(",")
         objWriter.Write(0)   '[15]
         objWriter.Write(",")
         objWriter.Write(0)   '[16]
         objWriter.Write(",")
         objWriter.Write(0)   '[17]
         objWriter.Write(",")
         ' The extended format adds four zero columns here and six more after the customer block.
         ' Both customer branches must write the same number of columns, so every line has the
         ' same width.
         If ExtendedFormat Then
           objWriter.Write(0)   '[18]
           objWriter.Write(",")
           objWriter.Write(0)   '[19]
           objWriter.Write(",")
           objWriter.Write(0)   '[20]
           objWriter.Write(",")
           objWriter.Write(0)   '[21] 
           objWriter.Write(",")
         End If


         ' Without a customer the block keeps its full width: code 0, empty quoted strings, and
         ' the same 99999999 credit limit as the customer branch.
         If objVoucher.Customer Is Nothing Then
           ' CUSTOMER DETAILS
           objWriter.Write(0)       ' [cust] CUSTOMER CODE
           objWriter.Write(",")
           objWriter.Write(0)     '[cust: 23]        Reference
           objWriter.Write(",")
           objWriter.Write("""""")   '[cust: 24]     Name
           objWriter.Write(",")
           objWriter.Write("""""")  '[cust: 25]     Address
           objWriter.Write(",")
           objWriter.Write("""""")  '[cust: 26]     Additional address
           objWriter.Write(",")
           objWriter.Write("""""")  '[cust: 27]     Postcode
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 28]     City
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 29]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 30]     Telephone number
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 31]     Fax number
           objWriter.Write(",")
           objWriter.Write("""""")   '[cust: 32]     MatchCode
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 33]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 34]
           objWriter.Write(",")
           objWriter.Write(99999999)    '[cust: 35]     Credit limit
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 36]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 37]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 38]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 39]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 40]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 41]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 42]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 43]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 44]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 45]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 46]
           objWriter.Write(",")
           ' The last standard customer column has no trailing comma; the extended columns start
           ' with their own comma.
           objWriter.Write(0)   '[cust: 47]

           If ExtendedFormat Then
             objWriter.Write(",")
             objWriter.Write("""""")      ' Enterprise Number 
             objWriter.Write(",")
             objWriter.Write("""""")   ' Enterprise Number, digits only
             objWriter.Write(",")
             objWriter.Write(0)
             objWriter.Write(",")
             objWriter.Write(0)
             objWriter.Write(",")
             objWriter.Write(0)
             objWriter.Write(",")
             objWriter.Write("""""")   ' E-mail
           End If

         Else
           ' CUSTOMER DETAILS
           objWriter.Write(objVoucher.Customer.CustomerNo)       ' [cust] CUSTOMER CODE
           objWriter.Write(",")
           objWriter.Write(0)     '[cust: 23]        Reference
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.Name & Chr(34))   '[cust: 24]     Name
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.MailingAddress & Chr(34))  '[cust: 25]     Address
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.MailingAddress2 & Chr(34))  '[cust: 26]     Additional address
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.MailingZip & Chr(34))  '[cust: 27]     Postcode
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.MailingCity & Chr(34))    '[cust: 28]     City
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 29]
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.Telephone & Chr(34))    '[cust: 30]     Telephone number
           objWriter.Write(",")
           objWriter.Write(Chr(34) & objVoucher.Customer.Telefax & Chr(34))    '[cust: 31]     Fax number
           objWriter.Write(",")
           ' MatchCode repeats the customer name.
           objWriter.Write(Chr(34) & objVoucher.Customer.Name & Chr(34))   '[cust: 32]     MatchCode
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 33]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 34]
           objWriter.Write(",")
           objWriter.Write(99999999)    '[cust: 35]     Credit limit
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 36]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 37]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 38]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 39]
           objWriter.Write(",")
           objWriter.Write("""""")    '[cust: 40]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 41]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 42]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 43]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 44]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 45]
           objWriter.Write(",")
           objWriter.Write(0)    '[cust: 46]
           objWriter.Write(",")
           objWriter.Write(0)   '[cust: 47]

           If ExtendedFormat Then
             objWriter.Write(",")
             objWriter.Write(Chr(34) & objVoucher.Customer.CompanyNo & Chr(34))   ' Enterprise Number 
             objWriter.Write(",")
             objWriter.Write(Chr(34) & UBL.GetOnlyDigits(objVoucher.Customer.CompanyNo) & Chr(34))   ' Enterprise Number, digits only
             objWriter.Write(",")
             objWriter.Write(0)
             objWriter.Write(",")
             objWriter.Write(0)
             objWriter.Write(",")
             objWriter.Write(0)
             objWriter.Write(",")
             ' The first non-blank address wins, in the order ReminderEmail, InvoiceEmail, Email,
             ' Email2. Whitespace-only values count as blank, and if none is set an empty quoted
             ' string is written.
             If Not String.IsNullOrWhiteSpace(objVoucher.Customer.ReminderEmail) Then
               objWriter.Write(Chr(34) & objVoucher.Customer.ReminderEmail & Chr(34))
             ElseIf Not String.IsNullOrWhiteSpace(objVoucher.Customer.InvoiceEmail) Then
               objWriter.Write(Chr(34) & objVoucher.Customer.InvoiceEmail & Chr(34))
             ElseIf Not String.IsNullOrWhiteSpace(objVoucher.Customer.Email) Then
               objWriter.Write(Chr(34) & objVoucher.Customer.Email & Chr(34))
             ElseIf Not String.IsNullOrWhiteSpace(objVoucher.Customer.Email2) Then
               objWriter.Write(Chr(34) & objVoucher.Customer.Email2 & Chr(34))
             Else
               objWriter.Write("""""")
             End If
           End If

         End If


         objWriter.WriteLine()

       End If
     End If
   Next

   objWriter.Close()

   Return FileName

 End Function
#End Region

#Region "Exported to Rubicon"

 ''' <summary>
 ''' Writes the Rubicon CSV export. Each field is padded to the fixed width shown by its pos.
 ''' comment, and fields are still separated by commas. Returns the path with a .csv extension.
 ''' </summary>
 Private Shared Function RubiconVouchersToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
   Dim objWriter As System.IO.StreamWriter
   Dim objVoucher As Voucher
   Dim objSetup As New Setup

   FileName = System.IO.Path.ChangeExtension(FileName, ".csv")

   objWriter = New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

   Dim DecimalFormat As New NumberFormatInfo()
   DecimalFormat.NumberDecimalDigits = 2
   DecimalFormat.NumberDecimalSeparator = "."
   DecimalFormat.NumberGroupSeparator = String.Empty
   DecimalFormat.NegativeSign = "-"

   For Each objVoucher In Vouchers
     ' Lines with a negative VatCode are always skipped here, and PostVat is not consulted. Lines
     ' that round to zero are skipped as in the other exports.
     If objVoucher.VatCode >= 0 AndAlso Math.Round(objVoucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

       objWriter.Write(97)  'FileType (pos. 1-2)
       objWriter.Write(",")
       objWriter.Write(objVoucher.VoucherDate.ToString("ddMMyy")) 'Voucher Date (pos. 3-8)
       objWriter.Write(",")
       ' The zero format pads short numbers but never cuts long ones. 42 becomes "000042", while
       ' 1234567 stays seven digits and overruns its six positions. The same holds for
       ' Department, Project, Debit, Credit, InvoiceNo and CustomerNo below.
       objWriter.Write(objVoucher.VoucherNo.ToString("000000")) 'Voucher Number (pos. 9-14)
       objWriter.Write(",")
       objWriter.Write(objVoucher.VoucherDate.ToString("ddMMyy")) 'Est. Date (pos. 15-20)
       objWriter.Write(",")

       If objVoucher.AccountType = AccountTypeEnum.Customer Then
         If objVoucher.Amount < 0 Then
           If objSetup.VoucherTypeCreditNote = String.Empty Then
             objWriter.Write("0002")  'Trans.type. (pos. 21-24)
           Else
             ' Setup types are zero-padded and cut to four characters: "7" becomes "0007" and
             ' "12345" becomes "1234".
             objWriter.Write(objSetup.VoucherTypeCreditNote.PadLeft(4, "0"c).Substring(0, 4))
           End If
         Else
           If objSetup.VoucherTypeInvoice = String.Empty Then
             objWriter.Write("0001")  'Trans.type. (pos. 21-24)
           Else
             objWriter.Write(objSetup.VoucherTypeInvoice.PadLeft(4, "0"c).Substring(0, 4))
           End If
         End If
       Else
         If objSetup.VoucherTypeGeneral = String.Empty Then
           objWriter.Write("0001")  'Trans.type. (pos. 21-24)
         Else
           objWriter.Write(objSetup.VoucherTypeGeneral.PadLeft(4, "0"c).Substring(0, 4))
         End If
       End If

       objWriter.Write(",")
       ' PadRight followed by Substring always yields exactly 30 characters, cutting longer text
       ' and filling shorter text with spaces. Description must not be Nothing.
       objWriter.Write(Chr(34) & objVoucher.Description.PadRight(30).Substring(0, 30) & Chr(34)) ' Narrative (pos. 25-54)
       objWriter.Write(",")
       objWriter.Write(objVoucher.Department.ToString("0000"))  'Real Time Journal Number (pos. 55-58)
       objWriter.Write(",")
       objWriter.Write(objVoucher.Project.ToString("00000"))  'Period Range (pos. 59-63)
       objWriter.Write(",")
       objWriter.Write(objVoucher.Debit.ToString("000000")) 'Debit Account (pos. 64-69)
       objWriter.Write(",")
       objWriter.Write(objVoucher.Credit.ToString("000000")) 'Credit Account (pos. 70-75)
       objWriter.Write(",")
       ' Negative codes never reach this point, so "00" means VatCode 0 and "01" means any
       ' positive code.
       If objVoucher.VatCode = 0 Then
         objWriter.Write("00")                   'Vat Rate number (pos. 76-77)
       Else
         objWriter.Write("01")                   'Vat Rate number (pos. 76-77)
       End If
       objWriter.Write(",")
       objWriter.Write("000")                      'VAT Intra Analysis (pos. 78-80)
       objWriter.Write(",")
       objWriter.Write("000000.0000")              'Currency Tender Unit (pos. 81-91)
       objWriter.Write(",")

       'Currency Nominated Unit + Eur/Nom exchange rate (pos. 92-102)
       objWriter.Write("00000000000.00")

       objWriter.Write(",")
       ' This always writes the Brto amount and does not consult PostVat. For example 1234.5
       ' becomes "00000001234.50"; a negative value gets a leading minus and is one character
       ' longer.
       objWriter.Write(objVoucher.AccountingBrtoAmount.ToString("00000000000.00", DecimalFormat))       'Base Currency Amount (pos. 103-113)
       objWriter.Write(",")
       If objVoucher.InvoiceNo <> 0 Then
         objWriter.Write(objVoucher.InvoiceNo.ToString("000000"))
       Else
         objWriter.Write("000000")         'Invoice / Credit note number
       End If
       objWriter.Write(",")
       If objVoucher.DueDate.HasValue Then
         objWriter.Write(objVoucher.DueDate.Value.ToString("ddMMyy"))  'Effective date 2 (pos. 122-127)
       Else
         objWriter.Write("000000")  'Effective date 2 (pos. 122-127)
       End If
       objWriter.Write(",")
       objWriter.Write("0000000000")               'External Reference number (pos. 128-137)
       objWriter.Write(",")
       objWriter.Write("00000000.00")              'Invoice Amount(pos. 138-149)
       objWriter.Write(",")
       ' KidCode is padded or cut to the 25 OCR positions.
       objWriter.Write(Chr(34) & New String(objVoucher.KidCode).PadRight(25).Substring(0, 25) & Chr(34)) 'OCR Ref ID Number(pos. 150-174)
       objWriter.Write(",")

       ' Without a customer, every field gets spaces or zeros of the same width as in the
       ' customer branch, so the row length stays fixed.
       If objVoucher.Customer Is Nothing Then
         objWriter.Write("000000")                       'Customer account (pos. 175-180)
         objWriter.Write(",")
         objWriter.Write("000000")                       'Selling customer account number (pos. 181-186)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Customer name (pos. 187-216)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Address Line 1 (pos. 217-246)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Address Line 2 (pos. 247-276)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(6) & Chr(34))                     'Zip / post code (pos. 277-282)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(25) & Chr(34))                    'Town / City (pos. 283-307) 
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))                    'Phone / Telex (pos. 308-337)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(15) & Chr(34))                    'Telephone number (pos. 338-352)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(15) & Chr(34))                    'Fax number (pos. 353-367)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(5) & Chr(34))                   'Long address (pos. 368-372)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(15) & Chr(34))                     'Corresponding address (pos. 373-387)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(15) & Chr(34))                    'Description name (pos. 388-402)
         objWriter.Write(",")
         objWriter.Write("99999999.99")                  'Credit Limit (pos. 403-412)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Swift code (pos. 413-442)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))                     'Iban (pos. 443-472)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Sap Number (pos. 473-502)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(6) & Chr(34))                    'Sap Number (pos. 503-508)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(25) & Chr(34))                    'Sap Number (pos. 509-533)
         objWriter.Write(",")
         objWriter.Write("000")               'Number pricing Table (pos. 534-536)
         objWriter.Write(",")
         objWriter.Write("0000")               'Player Credit Limit (pos. 537-540)
         objWriter.Write(",")
         objWriter.Write("00")               '000(pos. 541-543)
         objWriter.Write(",")
         objWriter.Write("00")               'Back Order Accept Y/N(pos. 544-545)
         objWriter.Write(",")
         objWriter.Write("000")               'Customer Vat Number(pos. 546-548)
         objWriter.Write(",")
         objWriter.Write("00")               'Product code marks CSV(pos. 549-550)
         objWriter.Write(",")
         objWriter.Write("00")               'Reserved field(pos. 551-552)
       Else
         objWriter.Write(objVoucher.Customer.CustomerNo.ToString("000000"))                       'Customer account (pos. 175-180)
         objWriter.Write(",")
         objWriter.Write("000000")                       'Selling customer account number (pos. 181-186)
         objWriter.Write(",")
         ' Customer text values must not be Nothing, since PadRight is called on each.
         objWriter.Write(Chr(34) & objVoucher.Customer.Name.PadRight(30).Substring(0, 30) & Chr(34))  'Customer name (pos. 187-216)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Customer.MailingAddress.PadRight(30).Substring(0, 30) & Chr(34))  'Address Line 1 (pos. 217-246)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Customer.MailingAddress2.PadRight(30).Substring(0, 30) & Chr(34))  'Address Line 2 (pos. 247-276)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Customer.MailingZip.PadRight(6).Substring(0, 6) & Chr(34))                     'Zip / post code (pos. 277-282)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Customer.MailingCity.PadRight(25).Substring(0, 25) & Chr(34))                    'Town / City (pos. 283-307) 
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))                    'Phone / Telex (pos. 308-337)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Customer.Telephone.PadRight(15).Substring(0, 15) & Chr(34))                    'Telephone number (pos. 338-352)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & objVoucher.Customer.Telefax.PadRight(15).Substring(0, 15) & Chr(34))                    'Fax number (pos. 353-367)
         objWriter.Write(",")
         ' Long address takes the first five characters of the customer name.
         objWriter.Write(Chr(34) & objVoucher.Customer.Name.PadRight(5).Substring(0, 5) & Chr(34))                   'Long address (pos. 368-372)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(15) & Chr(34))                     'Corresponding address (pos. 373-387)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(15) & Chr(34))                    'Description name (pos. 388-402)
         objWriter.Write(",")
         objWriter.Write("99999999.99")                  'Credit Limit (pos. 403-412)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Swift code (pos. 413-442)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))                     'Iban (pos. 443-472)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(30) & Chr(34))  'Sap Number (pos. 473-502)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(6) & Chr(34))                    'Sap Number (pos. 503-508)
         objWriter.Write(",")
         objWriter.Write(Chr(34) & Space(25) & Chr(34))                    'Sap Number (pos. 509-533)
         objWriter.Write(",")
         objWriter.Write("000")               'Number pricing Table (pos. 534-536)
         objWriter.Write(",")
         objWriter.Write("0000")               'Player Credit Limit (pos. 537-540)
         objWriter.Write(",")
         objWriter.Write("00")               '000(pos. 541-543)
         objWriter.Write(",")
         objWriter.Write("00")               'Back Order Accept Y/N(pos. 544-545)
         objWriter.Write(",")
         objWriter.Write("000")               'Customer Vat Number(pos. 546-548)
         objWriter.Write(",")
         objWriter.Write("00")               'Product code marks CSV(pos. 549-550)
         objWriter.Write(",")
         objWriter.Write("00")               'Reserved field(pos. 551-552)
       End If

       objWriter.WriteLine()

     End If
   Next

   objWriter.Close()

   Return FileName

 End Function

#End Region

End Class
