' Exports a list of accounting vouchers to disk in three import layouts, one function per layout.
' BusinessVouchersToDisk writes a tagged text file: directive lines, one row per distinct
' customer, then one row per voucher, each row made of quoted fields separated by spaces.
' GlobalVouchersToDisk writes comma-separated rows, with optional extra columns, and
' RubiconVouchersToDisk writes comma-separated rows whose fields are zero- or space-padded to
' fixed widths. Each function replaces the extension of the given path, overwrites the file in
' code page 1252, skips vouchers whose amount rounds to zero, and returns the path it wrote. The
' Setup object read inside each function supplies the PostVat switch and the optional voucher-type
' codes.
Imports System.IO
Imports PELLANOR

Partial Public Class ElectronicVouchers

#Region "Xtra"

  ''' <summary>
  ''' FileName is passed ByVal, so the caller learns the real path, with its .txt extension, only
  ''' from the return value.
  ''' </summary>
  Private Shared Function BusinessVouchersToDisk(FileName As String, Vouchers As List(Of Voucher), Heading As String, FirmNo As String) As String
    Dim Setup As New Setup
    ' Runs before any row is written, ahead of the GetCurrency and GetAccountingCurrencyCode
    ' lookups made in the voucher loop.
    RefreshCurrencies()

    FileName = Path.ChangeExtension(FileName, ".txt")
    ' Passing False for append replaces any existing file, and code page 1252 fixes how non-ASCII
    ' letters in names and addresses are encoded.
    Dim t As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    ' The firm wrapper is written only when FirmNo is given, and it must be closed by the matching
    ' @FIRM_END written after the loop.
    If Not String.IsNullOrEmpty(FirmNo) Then
      t.WriteLine("@FIRM_BEGIN(" & FirmNo & ")")
    End If
    t.WriteLine("@IMPORT_METHOD(1)")
    ' This header fixes the column order of the customer rows below, which is seven quoted values
    ' separated by single spaces.
    t.WriteLine("@Actor (=CustNo, Nm, Ad1, Ad2, PNo, PArea, Phone)")

    ' Collects the customer numbers already written, so a customer with several vouchers gets only
    ' one row.
    Dim CustomerNumbers As New List(Of Integer)
    For Each V In Vouchers
      If V.Customer IsNot Nothing Then
        If Not CustomerNumbers.Contains(V.Customer.CustomerNo) Then
          t.Write(""""c)
          t.Write(V.Customer.CustomerNo)
          t.Write(""" """)
          ' Double quotes delimit the fields, so any embedded double quote becomes an apostrophe;
          ' for example A "B" Ltd is written as A 'B' Ltd.
          t.Write(V.Customer.Name.Replace(""""c, "'"c))
          t.Write(""" """)
          t.Write(V.Customer.MailingAddress.Replace(""""c, "'"c))
          t.Write(""" """)
          t.Write(V.Customer.MailingAddress2.Replace(""""c, "'"c))
          t.Write(""" """)
          t.Write(V.Customer.MailingZip.Replace(""""c, "'"c))
          t.Write(""" """)
          t.Write(V.Customer.MailingCity.Replace(""""c, "'"c))
          t.Write(""" """)
          t.Write(V.Customer.Telephone.Replace(""""c, "'"c))
          t.Write(""""c)
          t.WriteLine()
          CustomerNumbers.Add(V.Customer.CustomerNo)
        End If
      End If
    Next

    t.WriteLine("@IMPORT_METHOD(3)")
    t.WriteLine("@WaBnd (ValDt)")
    ' The batch value date comes from the first voucher. An empty Vouchers list throws
    ' ArgumentOutOfRangeException here.
    t.WriteLine("""" & Vouchers(0).VoucherDate.ToString("yyyyMMdd") & """")
    ' VB string equality treats Nothing as equal to String.Empty, so both fall back to the default
    ' column list. A custom Heading must list the same fields in the same order as the fixed
    ' sequence each row writes below.
    If Heading = String.Empty Then
      t.WriteLine("@WaVo (VoNo, VoDt, ValDt, VoTp, Txt, DbAcCl, DbAcNo, DbTrnCl, DbTxCd, CrAcCl, CrAcNo, CrTrnCl, CrTxCd, Am, InvoNo, AgRef, PmtTrm, DueDt, CurAm, ExRt, R1, R2, R6, Cur, VatAm, TransSt, CID)")
    Else
      t.WriteLine(Heading)
    End If

    For Each V In Vouchers
      ' Lines with a negative VatCode are left out unless Setup.PostVat is on.
      If Not Setup.PostVat AndAlso V.VatCode < 0 Then Continue For
      ' Nothing here is numeric zero, so any line that rounds to 0.00 is skipped. For example
      ' 0.004 is dropped, while 0.005 rounds away from zero to 0.01 and is kept.
      If Math.Round(V.Amount, 2, MidpointRounding.AwayFromZero) = Nothing Then Continue For

      t.Write(""""c) 'VoNo
      t.Write(V.VoucherNo)
      t.Write(""" """) 'VoDt    
      t.Write(V.VoucherDate.ToString("yyyyMMdd"))
      t.Write(""" """) 'ValDt  
      t.Write(V.VoucherDate.ToString("yyyyMMdd"))
      t.Write(""" """) 'VoTp    
      ' Customer lines that are not day-taking lines get the credit-note type (default 12) when
      ' the amount is below zero, or the invoice type (default 11) otherwise. All other lines get
      ' the general type (default 6). A non-empty Setup value replaces each default.
      If V.AccountType = AccountTypeEnum.Customer AndAlso V.VoucherType <> VoucherTypeEnum.SelviFenLine Then
        If V.Amount < Nothing Then
          If Setup.VoucherTypeCreditNote = String.Empty Then
            t.Write(12)
          Else
            t.Write(Setup.VoucherTypeCreditNote)
          End If
        Else
          If Setup.VoucherTypeInvoice = String.Empty Then
            t.Write(11)
          Else
            t.Write(Setup.VoucherTypeInvoice)
          End If
        End If
      Else
        If Setup.VoucherTypeGeneral = String.Empty Then
          t.Write(6)
        Else
          t.Write(Setup.VoucherTypeGeneral)
        End If
      End If
      t.Write(""" """) 'Txt
      t.Write(V.Description.Replace(""""c, "'"c))
      t.Write(""" """) 'DbAcCl    
      ' A positive Debit fills the four debit columns and leaves the four credit columns empty;
      ' otherwise the debit columns are empty and the credit side is filled the same way.
      If V.Debit > 0 Then
        ' Typed accounts get class 1 for a customer and 3 otherwise, with zero transaction class
        ' and zero tax code. Lines with no account type get class 3 and carry the VAT information.
        If V.AccountType <> AccountTypeEnum.None Then
          If V.AccountType = AccountTypeEnum.Customer Then
            t.Write(1)
          Else
            t.Write(3)
          End If
          t.Write(""" """) 'DbAcNo
          t.Write(V.Debit)
          t.Write(""" """) 'DbTrnCl
          t.Write(0)
          t.Write(""" """) 'DbTxCd    
          t.Write(0)
        Else
          t.Write(3)
          t.Write(""" """) 'DbAcNo
          t.Write(V.Debit)
          t.Write(""" """) 'DbTrnCl
          ' A positive VatCode writes transaction class 1 and the VAT record's ExternalVatCode as
          ' the tax code, or 3 when that code is blank.
          If V.VatCode > 0 Then
            t.Write(1)
            t.Write(""" """) 'DbTxCd
            If Cache(Of Vat).GetID(V.VatCode).ExternalVatCode <> String.Empty Then
              t.Write(Cache(Of Vat).GetID(V.VatCode).ExternalVatCode)
            Else
              t.Write(3)
            End If
          Else
            ' A single free code is written as the tax code under class 2. A pair such as "5,7"
            ' writes 5 as the class and 7 as the tax code, and any third element is ignored. With
            ' no free code the line gets class 2 and tax code 4.
            If V.FreeVatCode <> String.Empty Then
              Dim VatAccounts As String() = V.FreeVatCode.Split(New Char() {","c})
              If VatAccounts.Length = 1 Then
                t.Write(2)
                t.Write(""" """) 'DbTxCd
                t.Write(V.FreeVatCode)
              Else
                t.Write(VatAccounts(0))
                t.Write(""" """) 'DbTxCd
                t.Write(VatAccounts(1))
              End If
            Else
              t.Write(2)
              t.Write(""" """) 'DbTxCd
              t.Write(4)
            End If
          End If
        End If
        ' Writes the four empty credit-side columns, which keeps the field count the same as on
        ' credit rows.
        t.Write(""" """) 'CrAcCl
        t.Write(""" """) 'CrAcNo
        t.Write(""" """) 'CrTrnCl
        t.Write(""" """) 'CrTxCd
      Else
        t.Write(""" """) 'DbAcCl    
        t.Write(""" """) 'DbAcNo
        t.Write(""" """) 'DbTrnCl
        t.Write(""" """) 'DbTxCd
        If V.AccountType <> AccountTypeEnum.None Then
          If V.AccountType = AccountTypeEnum.Customer Then
            t.Write(1)
          Else
            t.Write(3)
          End If
          t.Write(""" """) 'CrAcNo
          t.Write(V.Credit)
          t.Write(""" """) 'CrTrnCl
          t.Write(0)
          t.Write(""" """) 'CrTxCd    
          t.Write(0)
        Else
          t.Write(3)
          t.Write(""" """) 'CrAcNo
          t.Write(V.Credit)
          t.Write(""" """) 'CrTrnCl
          If V.VatCode > 0 Then
            t.Write(1)
            t.Write(""" """) 'CrTxCd
            If Cache(Of Vat).GetID(V.VatCode).ExternalVatCode <> String.Empty Then
              t.Write(Cache(Of Vat).GetID(V.VatCode).ExternalVatCode)
            Else
              t.Write(3)
            End If
          Else
            ' Same free-code rule as on the debit side: "5,7" becomes class 5 and tax code 7.
            If V.FreeVatCode <> String.Empty Then
              Dim FreeVatCode() As String = V.FreeVatCode.Split(New Char() {","})
              If FreeVatCode.Length = 1 Then
                t.Write(2)
                t.Write(""" """) 'CrTxCd
                t.Write(V.FreeVatCode)
              Else
                t.Write(FreeVatCode(0))
                t.Write(""" """) 'CrTxCd
                t.Write(FreeVatCode(1))
              End If
            Else
              t.Write(2)
              t.Write(""" """) 'CrTxCd
              t.Write(4)
            End If
          End If
        End If
      End If
      t.Write(""" """) 'Am
      ' With format "n" this gives two decimals, a dot separator and no grouping; for example
      ' 1234.5 becomes "1234.50" and -12 becomes "-12.00".
      Dim nfi As New System.Globalization.NumberFormatInfo()
      nfi.NumberDecimalDigits = 2
      nfi.NumberDecimalSeparator = "."
      nfi.NumberGroupSeparator = String.Empty
      nfi.NegativeSign = "-"
      ' With PostVat on the amount is AccountingAmount; otherwise it is AccountingBrtoAmount.
      If Setup.PostVat Then
        t.Write(V.AccountingAmount.ToString("n", nfi))
      Else
        t.Write(V.AccountingBrtoAmount.ToString("n", nfi))
      End If
      t.Write(""" """) 'InvoNo
      ' A cash-paid customer invoice puts InvoiceNo in both InvoNo and AgRef and leaves the
      ' payment terms and due date empty. Other customer lines, except day-taking lines, use
      ' VoucherNo as InvoNo and write DueDate when it is set. All remaining lines leave all four
      ' columns empty.
      If V.AccountType = AccountTypeEnum.Customer AndAlso V.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
        t.Write(V.InvoiceNo)
        t.Write(""" """) 'AgRef
        t.Write(V.InvoiceNo)
        t.Write(""" """) 'PmtTrm
        t.Write(""" """) 'DueDt
      ElseIf V.AccountType = AccountTypeEnum.Customer And V.VoucherType <> VoucherTypeEnum.SelviFenLine Then
        t.Write(V.VoucherNo)
        t.Write(""" """) 'AgRef
        t.Write(""" """) 'PmtTrm
        t.Write(""" """) 'DueDt
        If V.DueDate.HasValue Then t.Write(V.DueDate.Value.ToString("yyyyMMdd"))
      Else
        t.Write(""" """) 'AgRef
        t.Write(""" """) 'PmtTrm
        t.Write(""" """) 'DueDt
      End If
      t.Write(""" """) 'CurAm
      ' The currency amount is written only when CurrencyAmount is non-zero; otherwise the column
      ' stays empty.
      If V.CurrencyAmount <> Nothing Then
        t.Write(V.AccountingCurrencyAmount.ToString("n", nfi))
      End If
      t.Write(""" """) 'ExRt
      ' The rate is Amount divided by CurrencyAmount, scaled by ExchangeUnit. For example 1050 /
      ' 100 × 100 gives "1050.00". The column is empty when GetCurrency finds no currency.
      Dim Currency As Currency = GetCurrency(V.Currency)
      If Currency IsNot Nothing Then
        t.Write(((V.Amount / V.CurrencyAmount) * Currency.ExchangeUnit).ToString("n", nfi))
      End If
      t.Write(""" """) 'R1
      t.Write(V.Department)
      t.Write(""" """) 'R2
      t.Write(V.Project)
      t.Write(""" """) 'R6
      t.Write(V.AcObject)
      t.Write(""" """) 'Cur
      t.Write(GetAccountingCurrencyCode(V.Currency))
      t.Write(""" """) 'VatAm
      ' The VAT amount is written unsigned, whatever the sign of the line.
      t.Write(Math.Abs(V.VatAmount).ToString("n", nfi))
      t.Write(""" """) 'TransSt
      t.Write(1)
      t.Write(""" """) 'CID
      t.Write(V.KidCode)
      ' The closing quote ends the last field, and WriteLine ends the voucher row.
      t.Write(""""c)
      t.WriteLine()
    Next

    If Not String.IsNullOrEmpty(FirmNo) Then
      t.WriteLine("@FIRM_END(" & FirmNo & ")")
    End If
    ' Closing the writer flushes the buffered text to the file.
    t.Close()
    Return FileName
  End Function

#End Region

#Region "Global"

  ''' <summary>
  ''' FileName is ByRef, so the caller's variable also receives the new path. In extended mode
  ''' ChangeExtension prefixes a dot, turning "batch.dat" into "batch.ExtendedFormat.csv".
  ''' </summary>
  Private Shared Function GlobalVouchersToDisk(ByRef FileName As String, Vouchers As List(Of Voucher), Optional dateFormat As String = "ddMMyy", Optional ExtendedFormat As Boolean = False) As String
    Dim Setup As New Setup()
    If ExtendedFormat Then
      FileName = Path.ChangeExtension(FileName, "ExtendedFormat.csv")
    Else
      FileName = Path.ChangeExtension(FileName, ".csv")
    End If

    Dim t As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    ' Two decimals, a dot separator, no grouping and a leading minus sign, used for every
    ' "n"-formatted amount in the rows.
    Dim nfi As New System.Globalization.NumberFormatInfo()
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = "."
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    For Each V In Vouchers
      ' Same filters as in BusinessVouchersToDisk: negative-VAT lines are dropped unless PostVat
      ' is on, and lines that round to 0.00 are dropped.
      If Not Setup.PostVat AndAlso V.VatCode < 0 Then Continue For
      If Math.Round(V.Amount, 2, MidpointRounding.AwayFromZero) = Nothing Then Continue For

      Dim VatTaxCode As String
      Dim VatRateCode As String

      ' A negative VatCode gives tax 5 and rate 1. A zero VatCode uses FreeVatCode: blank gives
      ' 0/1, a single value v gives tax 0 and rate v, and a pair "a,b" gives rate a and tax b. A
      ' positive VatCode reads ExternalVatCode the same way, with 1 replacing 0 as the default
      ' tax; for example "3,1" gives rate 3 and tax 1.
      If V.VatCode < 0 Then
        VatTaxCode = 5
        VatRateCode = 1
      ElseIf V.VatCode = 0 Then
        If String.IsNullOrWhiteSpace(V.FreeVatCode) Then
          VatTaxCode = 0
          VatRateCode = 1
        Else
          Dim FreeVatCode() As String = V.FreeVatCode.Split(","c)
          If FreeVatCode.Count = 1 Then
            VatTaxCode = 0
            VatRateCode = FreeVatCode(0)
          Else
            VatTaxCode = FreeVatCode(1)
            VatRateCode = FreeVatCode(0)
          End If
        End If
      Else
        If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(V.VatCode).ExternalVatCode) Then
          VatTaxCode = 1
          VatRateCode = 1
        Else
          Dim VatExternalCodes As String() = Cache(Of Vat).GetID(V.VatCode).ExternalVatCode.Split(","c)
          If VatExternalCodes.Count = 1 Then
            VatTaxCode = 1
            VatRateCode = VatExternalCodes(0)
          Else
            VatTaxCode = VatExternalCodes(1)
            VatRateCode = VatExternalCodes(0)
          End If
        End If
      End If

      ' With PostVat on the tax code is always 0, but the rate code found above is kept.
      If Setup.PostVat Then VatTaxCode = 0

      t.Write(1)  'HKonserntype
      t.Write(",")
      ' dateFormat, "ddMMyy" by default, is used for both voucher-date columns and for the due
      ' date.
      t.Write(V.VoucherDate.ToString(dateFormat)) 'BiD
      t.Write(",")
      t.Write(V.VoucherNo) 'BiBNum
      t.Write(",")
      t.Write(V.VoucherDate.ToString(dateFormat)) 'HB_BilagsDato
      t.Write(",")
      ' Unlike the text layout, day-taking lines are not excluded here. Customer lines get
      ' credit-note type 2 when the amount is negative, or invoice type 1; other lines get general
      ' type 1. Non-empty Setup values override these defaults.
      If V.AccountType = AccountTypeEnum.Customer Then
        If V.Amount < 0 Then
          If Setup.VoucherTypeCreditNote = String.Empty Then
            t.Write(2)
          Else
            t.Write(Setup.VoucherTypeCreditNote)
          End If
        Else
          If Setup.VoucherTypeInvoice = String.Empty Then
            t.Write(1)
          Else
            t.Write(Setup.VoucherTypeInvoice)
          End If
        End If
      Else
        If Setup.VoucherTypeGeneral = String.Empty Then
          t.Write(1)
        Else
          t.Write(Setup.VoucherTypeGeneral)
        End If
      End If
      t.Write(",")
      t.Write("""" & V.Description & """")
      t.Write(",")
      t.Write(V.Department) ' DimET, seksjon
      t.Write(",")
      t.Write(V.Project) ' DimFO, fart?y effektkode
      t.Write(",")
      t.Write(V.Debit)
      t.Write(",")
      t.Write(V.Credit)
      t.Write(",")
      t.Write(VatTaxCode) ' TaxCode
      t.Write(",")
      ' Without a known currency, the code, rate and amount columns are each 0. With one, the rate
      ' is Amount / CurrencyAmount with no ExchangeUnit factor, and it is 0 when CurrencyAmount is
      ' zero.
      Dim Currency As Currency = GetCurrency(V.Currency)
      If Currency Is Nothing Then
        t.Write(0) 'CurrencyCode
        t.Write(",")
        t.Write(0) ' ExchangeRate
        t.Write(",")
        t.Write(0) 'Amount
      Else
        t.Write(Currency.AccountingCurrencyCode) 'CurrencyCode
        t.Write(",")
        If V.CurrencyAmount <> Nothing Then
          t.Write((V.Amount / V.CurrencyAmount).ToString("n", nfi)) ' ExchangeRate
        Else
          t.Write(0)
        End If
        t.Write(",")
        t.Write(V.AccountingCurrencyAmount.ToString("n", nfi)) 'Amount
      End If
      t.Write(",")
      If Setup.PostVat Then
        t.Write(V.AccountingAmount.ToString("n", nfi))
      Else
        t.Write(V.AccountingBrtoAmount.ToString("n", nfi))
      End If
      t.Write(",")
      ' This parses as (InvoiceNo = Nothing) = False, so a non-zero invoice number is written and
      ' zero writes 0.
      If V.InvoiceNo = Nothing = False Then
        t.Write(V.InvoiceNo) 'OCR/KID ref
      Else
        t.Write(0)
      End If
      t.Write(",")
      ' This parses as (DueDate Is Nothing) = False; without a due date the column is left empty
      ' between the commas.
      If V.DueDate Is Nothing = False Then t.Write(V.DueDate.Value.ToString(dateFormat)) 'Expiry Date
      t.Write(",")
      t.Write(0) 'DueDays1
      t.Write(",")
      t.Write(0) 'DueDays2
      t.Write(",")
      t.Write("""" & V.KidCode & """") 'Kid
      t.Write(",")
      t.Write(VatRateCode) 'VatCode
      t.Write(",")
      t.Write(0) 'NoVatPostings
      t.Write(",")
      t.Write("""""") 'VatCode2
      t.Write(",")
      t.Write(0) 'NoVatPostings2
      t.Write(",")
      t.Write(0) 'city satsbeløp
      t.Write(",")
      t.Write(0) 'grunnlagsbeløp
      t.Write(",")
      t.Write(0) 'bast beløp
      t.Write(",")
      t.Write(0) 'grunnret beløp
      t.Write(",")
      t.Write(0) 'bil beløp
      t.Write(",")
      t.Write(0) 'bilkg beløp
      t.Write(",")
      ' The extended layout adds four zero columns here and six more at the end of the customer
      ' block, so its rows have ten columns more than the standard layout.
      If ExtendedFormat Then
        t.Write(0) 'uten
        t.Write(",")
        t.Write(0) 'købeløp
        t.Write(",")
        t.Write(0) 'antl ansatte
        t.Write(",")
        t.Write(0)
        t.Write(",")
      End If
      ' The placeholder branch writes the same number of columns as the customer branch, so rows
      ' with and without a customer line up.
      If V.Customer Is Nothing Then
        t.Write(0) 'KundeNr
        t.Write(",")
        t.Write(0) 'HB_KundeNr
        t.Write(",")
        t.Write("""""") 'KundeNavn
        t.Write(",")
        t.Write("""""") 'Adresse1
        t.Write(",")
        t.Write("""""") 'Adresse2
        t.Write(",")
        t.Write("""""") 'Poststed
        t.Write(",")
        t.Write("""""") 'Adresse4
        t.Write(",")
        t.Write("""""") 'Telefon
        t.Write(",")
        t.Write("""""") 'MailAdr
        t.Write(",")
        t.Write("""""") 'AlfaSNavn
        t.Write(",")
        t.Write("""""") 'OrgNr
        t.Write(",")
        t.Write("""""") 'Adresse5
        t.Write(",")
        t.Write("""""") 'ExpDato
        t.Write(",")
        t.Write(99999999) 'DimRA
        t.Write(",")
        t.Write("""""") 'ObjektnrTjeneste
        t.Write(",")
        t.Write("""""") 'DimBB, avdeling
        t.Write(",")
        t.Write("""""") 'Valutakode
        t.Write(",")
        t.Write("""""") 'KundeEmail
        t.Write(",")
        t.Write("""""")
        t.Write(",")
        t.Write(0) 'Forf_30d
        t.Write(",")
        t.Write(0) 'Forf_60d
        t.Write(",")
        t.Write(0) 'Forf_90d
        t.Write(",")
        t.Write(0) 'Forf_120d
        t.Write(",")
        t.Write(0) 'Forf_om
        t.Write(",")
        t.Write(0) 'Innbet_siste
        t.Write(",")
        t.Write(0) 'Kdt_grense
        If ExtendedFormat Then
          t.Write(",")
          t.Write("""""") 'Orgnr
          t.Write(",")
          t.Write("""""") 'Day(Datovalue)
          t.Write(",")
          t.Write(0) 'plassering
          t.Write(",")
          t.Write(0) 'Forf.d-90
          t.Write(",")
          t.Write(0) 'likviditet
          t.Write(",")
          t.Write("""""") 'Myrrtext
        End If
      Else
        ' In this branch the values follow the fixed column positions of the placeholder branch
        ' above, position by position.
        t.Write(V.Customer.CustomerNo) 'KundeNr
        t.Write(",")
        t.Write(0) 'HB_KundeNr
        t.Write(",")
        t.Write("""" & V.Customer.Name & """") 'KundeNavn
        t.Write(",")
        t.Write("""" & V.Customer.MailingAddress & """") 'Adresse1
        t.Write(",")
        t.Write("""" & V.Customer.MailingAddress2 & """") 'Adresse2
        t.Write(",")
        t.Write("""" & V.Customer.MailingZip & """") 'Poststed
        t.Write(",")
        t.Write("""" & V.Customer.MailingCity & """") 'Adresse4
        t.Write(",")
        t.Write("""""") 'Telefon
        t.Write(",")
        t.Write("""" & V.Customer.Telephone & """") 'MailAdr
        t.Write(",")
        t.Write("""" & V.Customer.Telefax & """") 'AlfaSNavn
        t.Write(",")
        t.Write("""" & V.Customer.Name & """") 'OrgNr
        t.Write(",")
        t.Write("""""") 'Adresse5
        t.Write(",")
        t.Write("""""") 'ExpDato
        t.Write(",")
        t.Write(99999999) 'DimRA
        t.Write(",")
        t.Write("""""") 'ObjektnrTjeneste
        t.Write(",")
        t.Write("""""") 'DimBB
        t.Write(",")
        t.Write("""""") 'Valutakode
        t.Write(",")
        t.Write("""""") 'KundeEmail
        t.Write(",")
        t.Write("""""")
        t.Write(",")
        t.Write(0) 'Forf_30d
        t.Write(",")
        t.Write(0) 'Forf_60d
        t.Write(",")
        t.Write(0) 'Forf_90d
        t.Write(",")
        t.Write(0) 'Forf_120d
        t.Write(",")
        t.Write(0) 'Forf_om
        t.Write(",")
        t.Write(0) 'Innbet_siste
        t.Write(",")
        t.Write(0) 'Kdt_grense
        If ExtendedFormat Then
          t.Write(",")
          t.Write("""" & V.Customer.CompanyNo & """") 'Orgnr
          t.Write(",")
          ' The second extended column holds CompanyNo after UBL.GetOnlyDigits.
          t.Write("""" & UBL.GetOnlyDigits(V.Customer.CompanyNo) & """") 'Day(Datovalue)
          t.Write(",")
          t.Write(0) 'plassering
          t.Write(",")
          t.Write(0) 'Forf.d-90
          t.Write(",")
          t.Write(0) 'likviditet
          t.Write(",")
          ' The first non-blank address wins, checked in this order: ReminderEmail, InvoiceEmail,
          ' Email, Email2. If all are blank an empty quoted field is written.
          If Not String.IsNullOrWhiteSpace(V.Customer.ReminderEmail) Then
            t.Write("""" & V.Customer.ReminderEmail & """") 'Myrrtext
          ElseIf Not String.IsNullOrWhiteSpace(V.Customer.InvoiceEmail) Then
            t.Write("""" & V.Customer.InvoiceEmail & """") 'Myrrtext
          ElseIf Not String.IsNullOrWhiteSpace(V.Customer.Email) Then
            t.Write("""" & V.Customer.Email & """") 'Myrrtext
          ElseIf Not String.IsNullOrWhiteSpace(V.Customer.Email2) Then
            t.Write("""" & V.Customer.Email2 & """") 'Myrrtext
          Else
            t.Write("""""") 'Myrrtext
          End If
        End If
      End If
      t.WriteLine()
    Next

    t.Close()
    Return FileName
  End Function

#End Region

#Region "Rubicon"

  ''' <summary>
  ''' FileName is ByVal here, so only the return value carries the .csv path.
  ''' </summary>
  Private Shared Function RubiconVouchersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
    Dim Setup As New Setup

    FileName = Path.ChangeExtension(FileName, ".csv")
    Dim t As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
    Dim nfi As New System.Globalization.NumberFormatInfo()
    nfi.NumberDecimalDigits = 2
    nfi.NumberDecimalSeparator = "."
    nfi.NumberGroupSeparator = String.Empty
    nfi.NegativeSign = "-"

    For Each V In Vouchers
      ' Unlike the other two layouts, lines with a negative VatCode are always skipped, whatever
      ' PostVat says.
      If V.VatCode < 0 Then Continue For
      If Math.Round(V.Amount, 2, MidpointRounding.AwayFromZero) = Nothing Then Continue For

      t.Write(97) '		HKonserntype
      t.Write(",")
      t.Write(V.VoucherDate.ToString("ddMMyy")) '		HB_BilDato  
      t.Write(",")
      ' The "000000" format pads to at least six digits, so 42 becomes "000042". Longer numbers
      ' are written in full, not truncated.
      t.Write(V.VoucherNo.ToString("000000")) '  		HB_BilNum
      t.Write(",")
      t.Write(V.VoucherDate.ToString("ddMMyy")) '		HB_BilagsDato
      t.Write(",")
      ' Type codes are forced to four characters: PadLeft then Substring keeps the first four, so
      ' "7" becomes "0007" and "12345" becomes "1234".
      If V.AccountType = AccountTypeEnum.Customer Then
        If V.Amount < Nothing Then
          If Setup.VoucherTypeCreditNote = String.Empty Then
            t.Write("0002")
          Else
            t.Write(Setup.VoucherTypeCreditNote.PadLeft(4, "0"c).Substring(0, 4))
          End If
        Else
          If Setup.VoucherTypeInvoice = String.Empty Then
            t.Write("0001")
          Else
            t.Write(Setup.VoucherTypeInvoice.PadLeft(4, "0"c).Substring(0, 4))
          End If
        End If
      Else
        If Setup.VoucherTypeGeneral = String.Empty Then
          t.Write("0001")
        Else
          t.Write(Setup.VoucherTypeGeneral.PadLeft(4, "0"c).Substring(0, 4))
        End If
      End If
      t.Write(",")
      ' The description is padded or cut to exactly 30 characters inside the quotes.
      t.Write(""""c & V.Description.PadRight(30).Substring(0, 30) & """")
      t.Write(",")
      t.Write(V.Department.ToString("0000")) '	DimET, seksjon
      t.Write(",")
      t.Write(V.Project.ToString("00000")) '	DimFO, fart?y effektkode
      t.Write(",")
      t.Write(V.Debit.ToString("000000"))
      t.Write(",")
      t.Write(V.Credit.ToString("000000"))
      t.Write(",")
      ' A zero VatCode writes "00" and any other code writes "01"; negative codes never reach this
      ' point.
      If V.VatCode = Nothing Then
        t.Write("00")
      Else
        t.Write("01")
      End If
      t.Write(",")
      ' The currency code, exchange-rate and currency-amount columns are constant zero-filled
      ' fields of fixed width.
      t.Write("000")
      t.Write(",")
      t.Write("000000.0000")
      t.Write(",")
      t.Write("00000000000.00")
      t.Write(",")
      ' Always the gross AccountingBrtoAmount, whatever PostVat says, padded to eleven integer
      ' digits. For example 1234.5 becomes "00000001234.50" and -5 becomes "-00000000005.00".
      t.Write(V.AccountingBrtoAmount.ToString("00000000000.00", nfi))
      t.Write(",")
      ' As in the CSV layout, this reads (InvoiceNo = Nothing) = False: non-zero numbers are
      ' zero-padded to six digits, and zero writes "000000".
      If V.InvoiceNo = Nothing = False Then
        t.Write(V.InvoiceNo.ToString("000000")) 'OCR/KID ref
      Else
        t.Write("000000")
      End If
      t.Write(",")
      If V.DueDate Is Nothing = False Then
        t.Write(V.DueDate.Value.ToString("ddMMyy")) 'Expiry Date
      Else
        t.Write("000000")
      End If
      t.Write(",")
      t.Write("0000000000")
      t.Write(",")
      t.Write("00000000.00")
      t.Write(",")
      ' KidCode is converted to a Char array and back to a String, then padded or cut to 25
      ' characters.
      t.Write(""""c & New String(CType(V.KidCode, Char())).PadRight(25).Substring(0, 25) & """")
      t.Write(",")
      ' The blank fields have the same widths as the customer branch below: 30, 30, 30, 6, 25, 30,
      ' 15, 15, 5, 15 and 15 characters.
      If V.Customer Is Nothing Then
        t.Write("000000") 'KundeNr
        t.Write(",")
        t.Write("000000") 'HB_KundeNr
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'KundeNavn
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'Adresse1
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'Adresse2
        t.Write(",")
        t.Write(""""c & Space(6) & """") 'Poststed
        t.Write(",")
        t.Write(""""c & Space(25) & """") 'Adresse4
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'Telefon
        t.Write(",")
        t.Write(""""c & Space(15) & """") 'MailAdr
        t.Write(",")
        t.Write(""""c & Space(15) & """") 'AlfaSNavn
        t.Write(",")
        t.Write(""""c & Space(5) & """") 'OrgNr
        t.Write(",")
        t.Write(""""c & Space(15) & """") 'Adresse5
        t.Write(",")
        t.Write(""""c & Space(15) & """") 'ExpDato
        t.Write(",")
        t.Write("99999999.99") 'DimRA
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'ObjektnrTjeneste
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'DimBB
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'Valutakode
        t.Write(",")
        t.Write(""""c & Space(6) & """") 'KundeEmail
        t.Write(",")
        t.Write(""""c & Space(25) & """") 'Forf_30d
        t.Write(",")
        t.Write("000") 'Forf_60d
        t.Write(",")
        t.Write("0000") 'Forf_90d
        t.Write(",")
        t.Write("00") 'Forf_120d
        t.Write(",")
        t.Write("00") 'Forf_om
        t.Write(",")
        t.Write("000") 'Innbet_siste
        t.Write(",")
        t.Write("00") 'dato siste innbet
        t.Write(",")
        t.Write("00") 'Kdt_grense
      Else
        ' Each customer value is padded or cut to the width of the matching placeholder, and Name
        ' is repeated cut to five characters.
        t.Write(V.Customer.CustomerNo.ToString("000000")) 'KundeNr
        t.Write(",")
        t.Write("000000") 'HB_KundeNr
        t.Write(",")
        t.Write(""""c & V.Customer.Name.PadRight(30).Substring(0, 30) & """")
        t.Write(",")
        t.Write(""""c & V.Customer.MailingAddress.PadRight(30).Substring(0, 30) & """")
        t.Write(",")
        t.Write(""""c & V.Customer.MailingAddress2.PadRight(30).Substring(0, 30) & """")
        t.Write(",")
        t.Write(""""c & V.Customer.MailingZip.PadRight(6).Substring(0, 6) & """")
        t.Write(",")
        t.Write(""""c & V.Customer.MailingCity.PadRight(25).Substring(0, 25) & """")
        t.Write(",")
        t.Write(""""c & Space(30) & """") '"Adresse5"
        t.Write(",")
        t.Write(""""c & V.Customer.Telephone.PadRight(15).Substring(0, 15) & """")
        t.Write(",")
        t.Write(""""c & V.Customer.Telefax.PadRight(15).Substring(0, 15) & """")
        t.Write(",")
        t.Write(""""c & V.Customer.Name.PadRight(5).Substring(0, 5) & """")
        t.Write(",")
        t.Write(""""c & Space(15) & """") '"Adresse5"
        t.Write(",")
        t.Write(""""c & Space(15) & """") '"Adresse5"
        t.Write(",")
        t.Write("99999999.99")
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'ObjektnrTjeneste
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'DimBB
        t.Write(",")
        t.Write(""""c & Space(30) & """") 'Valutakode
        t.Write(",")
        t.Write(""""c & Space(6) & """") 'KundeEmail
        t.Write(",")
        t.Write(""""c & Space(25) & """") 'Forf_30d
        t.Write(",")
        t.Write("000")
        t.Write(",")
        t.Write("0000")
        t.Write(",")
        t.Write("00")
        t.Write(",")
        t.Write("00")
        t.Write(",")
        t.Write("000")
        t.Write(",")
        t.Write("00")
        t.Write(",")
        t.Write("00")
      End If
      t.WriteLine()
    Next

    t.Close()
    Return FileName
  End Function

#End Region

End Class
