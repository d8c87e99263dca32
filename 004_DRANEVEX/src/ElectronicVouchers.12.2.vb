' Writes lists of Voucher objects to text files in several fixed export layouts, one shared
' function per layout. Each function creates or overwrites a Windows-1252 file, writes one record
' per qualifying voucher (plus customer records in two layouts), closes the writer and returns the
' path it wrote. Voucher type codes come from a fresh Setup instance, currency data from
' GetCurrency and GetAccountingCurrencyCode, and external VAT codes from Cache(Of Vat). Three
' functions call RefreshCurrencies before their loop. Every voucher layout skips vouchers whose
' amount rounds to zero at two decimals, and all but AvendoToDisk also skip negative VatCode
' values.
Imports System.IO
Imports System.IO.StringWriter
Imports System.Text
Imports PELLANOR
Imports System.Globalization
Imports System.Xml.Serialization
Imports RestSharp
Imports RestSharp.Serializers.NewtonsoftJson
Imports JSWC

Partial Class ElectronicVouchers
	''' <summary>
	''' Builds a comma-separated journal with a .jou extension, one line per voucher, where text
	''' fields are wrapped in Chr(34) quotes and the last field is a running line counter; returns
	''' the renamed path.
	''' </summary>
	Private Shared Function AvendoToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
		' Read for CompanyNo and the three voucher type settings used in the second field.
		Dim Setup As New Setup

		' ChangeExtension swaps the extension, so "out.txt" becomes "out.jou" and a name without
		' extension gets ".jou" appended.
		FileName = Path.ChangeExtension(FileName, ".jou")
		' False means an existing file is overwritten; code page 1252 stores letters such as ø as
		' single bytes.
		Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

		' Starts at 1 and rises only when a line is actually written, so skipped vouchers leave no
		' gap in the numbering.
		Dim c As Integer = 1

		For Each Voucher In Vouchers
			' Rounding away from zero: 0.004 becomes 0.00 and the voucher is skipped, while 0.005
			' and -0.005 become 0.01 and -0.01 and are written.
			If Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
				' The company number from Setup goes through UBL.GetOnlyDigits and is quoted as
				' the first field.
				Writer.Write(Chr(34) & UBL.GetOnlyDigits(Setup.CompanyNo) & Chr(34))
				Writer.Write(",")
				' Customer vouchers take the credit-note type when the amount is negative and the
				' invoice type otherwise; other accounts take the general type. An empty setting
				' writes Asc("a"), which is the integer 97, not the letter.
				If Voucher.AccountType = AccountTypeEnum.Customer Then
					If Voucher.Amount < 0 Then
						If Setup.VoucherTypeCreditNote = String.Empty Then
							Writer.Write(Asc("a"))
						Else
							Writer.Write(Setup.VoucherTypeCreditNote)
						End If
					Else
						If Setup.VoucherTypeInvoice = String.Empty Then
							Writer.Write(Asc("a"))
						Else
							Writer.Write(Setup.VoucherTypeInvoice)
						End If
					End If
				Else
					If Setup.VoucherTypeGeneral = String.Empty Then
						Writer.Write(Asc("a"))
					Else
						Writer.Write(Setup.VoucherTypeGeneral)
					End If
				End If
				Writer.Write(",")
				' The voucher date fills both the third and fifth fields, formatted as
				' day.month.four-digit year.
				Writer.Write(Voucher.VoucherDate.ToString("dd.MM.yyyy"))
				Writer.Write(",")
				Writer.Write(Voucher.VoucherNo)
				Writer.Write(",")
				Writer.Write(Voucher.VoucherDate.ToString("dd.MM.yyyy"))
				Writer.Write(",")
				' Only customer lines get a code here, chosen by the sign of the amount; other
				' lines leave this field empty between the commas.
				If Voucher.AccountType = AccountTypeEnum.Customer Then
					If Voucher.Amount < 0 Then
						Writer.Write("10013")
					Else
						Writer.Write("10012")
					End If
				End If
				Writer.Write(",")
				Writer.Write(Chr(34) & Voucher.Description & Chr(34))
				Writer.Write(",")
				Writer.Write(Chr(34))
				' Department and project are always quoted, so a zero value gives an empty pair of
				' quotes rather than a missing field.
				If Voucher.Department <> 0 Then
					Writer.Write(Voucher.Department)
				End If
				Writer.Write(Chr(34))
				Writer.Write(",")
				Writer.Write(Chr(34))
				If Voucher.Project <> 0 Then
					Writer.Write(Voucher.Project)
				End If
				Writer.Write(Chr(34))
				Writer.Write(",")
				' A nonzero debit writes the quoted account and then a side flag of 2 for
				' customers or 1 otherwise; a zero debit writes two quotes and 0, so both branches
				' emit the same two fields.
				If Voucher.Debit <> 0 Then
					Writer.Write(Chr(34) & Voucher.Debit & Chr(34))
					Writer.Write(",")
					If Voucher.AccountType = AccountTypeEnum.Customer Then
						Writer.Write("2")
					Else
						Writer.Write("1")
					End If
				Else
					Writer.Write("""""" & ",0")
				End If
				Writer.Write(",")
				' Same two-field pattern as the debit side, applied to the credit account.
				If Voucher.Credit <> 0 Then
					Writer.Write(Chr(34) & Voucher.Credit & Chr(34))
					Writer.Write(",")
					If Voucher.AccountType = AccountTypeEnum.Customer Then
						Writer.Write("2")
					Else
						Writer.Write("1")
					End If
				Else
					Writer.Write("""""" & ",0")
				End If
				Writer.Write(",")
				' VAT flag field: codes -1 and 0 both give 0, every other code gives 1.
				Select Case Voucher.VatCode
					Case -1 '¤¤¤ Blanding av nøytrale og vanlige avgiftskoder
						Writer.Write("0")
					Case 0
						Writer.Write("0")
					Case Else
						Writer.Write("1")
				End Select

				Writer.Write(",")
				' With the "n" format these settings give two decimals, a point and no grouping,
				' so 1234.5 prints as "1234.50" and -7 as "-7.00".
				Dim nfi As New NumberFormatInfo
				nfi.NumberDecimalDigits = 2
				nfi.NumberDecimalSeparator = "."
				nfi.NumberGroupSeparator = String.Empty
				nfi.NegativeSign = "-"
				' When GetCurrency returns Nothing, three zero fields stand in for code, rate and
				' amount so the column count stays fixed.
				Dim cur As Currency = GetCurrency(Voucher.Currency)
				If cur Is Nothing Then
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
				Else
					Writer.Write(cur.AccountingCurrencyCode)
					Writer.Write(",")
					' The rate is Amount divided by CurrencyAmount, e.g. 1000 / 100 prints
					' "10.00"; a zero CurrencyAmount skips the division and writes 0.
					If Voucher.CurrencyAmount <> 0 Then
						Writer.Write((Voucher.Amount / Voucher.CurrencyAmount).ToString("n", nfi))
					Else
						Writer.Write("0")
					End If
					Writer.Write(",")
					Writer.Write(Voucher.AccountingCurrencyAmount.ToString("n", nfi))
				End If
				Writer.Write(",")
				' The accounting amount uses the same two-decimal format, followed by a fixed 0
				' field.
				Writer.Write(Voucher.AccountingAmount.ToString("n", nfi))
				Writer.Write(",")
				Writer.Write("0")
				Writer.Write(",")

				' Without a due date the field stays empty but its comma is still written.
				If Voucher.DueDate.HasValue Then
					Writer.Write(Voucher.DueDate.Value.ToString("dd.MM.yyyy"))
				End If
				Writer.Write(",")
				Writer.Write("0")
				Writer.Write(",")
				Writer.Write("0")
				Writer.Write(",")
				' VB's & turns a Nothing KidCode into an empty string, so the field becomes a pair
				' of quotes.
				Writer.Write(Chr(34) & Voucher.KidCode & Chr(34))
				Writer.Write(",")
				' External VAT code field: -1 writes 1, 0 uses FreeVatCode or 1 when that is
				' empty, and other codes look up the Vat entry by id and use its ExternalVatCode,
				' again falling back to 1.
				Select Case Voucher.VatCode
					Case -1
						Writer.Write("1")
					Case 0
						If Voucher.FreeVatCode <> String.Empty Then
							Writer.Write(Voucher.FreeVatCode)
						Else
							Writer.Write("1")
						End If
					Case Else
						If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
							Writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
						Else
							Writer.Write("1")
						End If
				End Select
				Writer.Write(",")
				' The account number is written only for customer vouchers; other lines get an
				' empty quoted field.
				If Voucher.AccountType = AccountTypeEnum.Customer Then
					Writer.Write(Chr(34) & Voucher.Account & Chr(34))
				Else
					Writer.Write("""""")
				End If
				Writer.Write(",")
				Writer.Write("0")
				Writer.Write(",")
				' Without a customer the same positions are filled with empty quotes and zeros,
				' keeping the column count equal to the customer branch below, including the
				' 99999999 value at the same position.
				If Voucher.Customer Is Nothing Then
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write(99999999)
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					' Last flag before the counter: 1 only for customer vouchers with a negative
					' amount, 0 in every other case.
					If Voucher.AccountType = AccountTypeEnum.Customer Then
						If Voucher.Amount < 0 Then
							Writer.Write("1")
						Else
							Writer.Write("0")
						End If
					Else
						Writer.Write("0")
					End If
					Writer.Write(",")
					' The counter closes the record and is then advanced for the next written
					' line.
					Writer.Write(c)
					c += 1
				Else
					' The customer's Name appears twice in this block, in the third field and
					' again after Telefax.
					Writer.Write(Chr(34) & Voucher.Customer.CustomerNo & Chr(34))
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.Name & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.MailingAddress & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.MailingAddress2 & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.MailingZip & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.MailingCity & Chr(34))
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.Contact & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.Telephone & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.Telefax & Chr(34))
					Writer.Write(",")
					Writer.Write(Chr(34) & Voucher.Customer.Name & Chr(34))
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write(99999999)
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("""""")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					Writer.Write("0")
					Writer.Write(",")
					If Voucher.AccountType = AccountTypeEnum.Customer Then
						If Voucher.Amount < 0 Then
							Writer.Write("1")
						Else
							Writer.Write("0")
						End If
					Else
						Writer.Write("0")
					End If
					Writer.Write(",")
					Writer.Write(c)
					c += 1
				End If
				' Ends the record inside the amount check, so skipped vouchers produce no empty
				' line.
				Writer.WriteLine()
			End If
		Next

		' Closing flushes the buffered text to disk; the path is returned only after that.
		Writer.Close()

		Return FileName
	End Function

	''' <summary>
	''' Writes one comma-separated customer line for each voucher that carries a Customer, with no
	''' merging, so a customer on three vouchers yields three identical lines. Returns Nothing when
	''' no voucher had a customer, though the file has still been created empty.
	''' </summary>
	Private Shared Function BASCustomersToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
		' ChangeExtension inserts the period, so "out.dat" becomes "out.Cus.txt".
		FileName = Path.ChangeExtension(FileName, "Cus.txt")
		' Starts False and becomes True on the first customer line, deciding whether the path or
		' Nothing is returned.
		Dim autoInclude As Boolean
		Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
		For Each Voucher In Vouchers
			If Not Voucher.Customer Is Nothing Then
				autoInclude = True
				' The line opens with 0, a quoted "K" and the unquoted customer number.
				Writer.Write(0)
				Writer.Write(",")
				Writer.Write(Chr(34) & "K" & Chr(34))
				Writer.Write(",")
				Writer.Write(Voucher.Customer.CustomerNo)
				' The literals ",""" and """,""" each write a comma and a quote, so every value
				' between them ends up quoted; a name X is written as ,"X", in the output.
				Writer.Write(",""")
				Writer.Write("")
				Writer.Write(""",""")
				Writer.Write(Voucher.Customer.Name)
				Writer.Write(""",""")
				Writer.Write(Voucher.Customer.MailingAddress)
				Writer.Write(""",""")
				Writer.Write(Voucher.Customer.MailingAddress2)
				Writer.Write(""",""")
				' Zip code and city are joined by a single space into one quoted field.
				Writer.Write(Voucher.Customer.MailingZip & " " & Voucher.Customer.MailingCity)
				Writer.Write(""",""")
				Writer.Write("")
				Writer.Write(""",")
				Writer.Write(0)
				Writer.Write(",""")
				' Takes the accounting currency code from the customer's own Currency object.
				Writer.Write(Voucher.Customer.Currency.AccountingCurrencyCode)
				Writer.Write(""",")
				Writer.Write(0)
				Writer.Write(",")
				Writer.Write(0)
				Writer.Write(",""")
				Writer.Write(Voucher.Customer.Telephone)
				Writer.Write(""",""")
				Writer.Write(Voucher.Customer.Telefax)
				Writer.Write(""",""")
				' CompanyNo fills two consecutive quoted fields.
				Writer.Write(Voucher.Customer.CompanyNo)
				Writer.Write(""",""")
				Writer.Write(Voucher.Customer.CompanyNo)
				Writer.Write(""",""")
				Writer.Write(Voucher.Customer.Email)
				' Closes the quote opened before Email; the line has no trailing comma.
				Writer.Write(Chr(34))
				Writer.WriteLine()
			End If
		Next

		Writer.Close()
		' The file exists either way; the Nothing return only tells the caller that nothing was
		' written to it.
		If autoInclude Then
			Return (FileName)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Writes 40-field comma-separated transaction lines, each starting with a quoted "T", to a
	''' .txt file; the numbered comments give the field meaning. Vouchers with negative VatCode or
	''' an amount rounding to zero are skipped, and written lines are numbered from 1.
	''' </summary>
	Private Shared Function BASVouchersToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
		Dim Setup As New Setup

		FileName = Path.ChangeExtension(FileName, ".txt")
		' Called once before the loop, ahead of the GetCurrency and GetAccountingCurrencyCode
		' calls in fields 34 and 35.
		RefreshCurrencies()
		' Same two-decimal, point-separated, ungrouped format used for amounts in fields 9 and 33.
		Dim nfi As New NumberFormatInfo
		nfi.NumberDecimalDigits = 2
		nfi.NumberDecimalSeparator = "."
		nfi.NumberGroupSeparator = String.Empty
		nfi.NegativeSign = "-"
		Dim lineCnt As Integer = 0

		Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

		For Each Voucher In Vouchers
			' VatCode -1 is excluded here even when the amount is nonzero, unlike the .jou export,
			' which writes such vouchers.
			If Voucher.VatCode >= 0 AndAlso Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
				' Incremented only for written vouchers, so the post number in field 4 runs 1, 2,
				' 3 without gaps.
				lineCnt += 1

				'....1
				Writer.Write(Chr(34))
				Writer.Write("T")
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....2 Standart
				Writer.Write("0")
				Writer.Write(",")
				'....3 - Periodelåst
				Writer.Write("0")
				Writer.Write(",")
				'....4 - Postenr, Posten nummer i en periode. Øker med 1 for hver ny post
				Writer.Write(lineCnt)
				Writer.Write(",")
				'....5 - Bilagsdato
				Writer.Write(Voucher.VoucherDate.ToString("ddMMyy"))
				Writer.Write(",")
				'....6 - Bilagsnummer, Stemmer overrens med Kbo's fakturanummer. Max 6 siffer
				Writer.Write(Voucher.VoucherNo)
				Writer.Write(",")
				'....7 - Treffnummer
				If Voucher.AccountType = AccountTypeEnum.Customer Then
					If Voucher.Amount < 0 Then
						If IsNumeric(Setup.VoucherTypeCreditNote) Then
							Writer.Write(Setup.VoucherTypeCreditNote)
						Else
							Writer.Write(0)
						End If
					Else
						If IsNumeric(Setup.VoucherTypeInvoice) Then
							Writer.Write(Setup.VoucherTypeInvoice)
						Else
							Writer.Write(0)
						End If
					End If
				Else
					If IsNumeric(Setup.VoucherTypeGeneral) Then
						Writer.Write(Setup.VoucherTypeGeneral)
					Else
						Writer.Write(0)
					End If
				End If
				Writer.Write(",")
				'....8 - Beskrivelse
				Writer.Write(Chr(34))
				Writer.Write(Voucher.Description)
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....9 - Avd. for valutafri kont
				Writer.Write(Voucher.AccountingBrtoAmount.ToString("n", nfi))
				Writer.Write(",")
				'....10 - Konto for det store forholdet
				Writer.Write(Voucher.Debit)
				Writer.Write(",")
				'....11 - Valuta for det store forholdet
				Writer.Write(0)
				Writer.Write(",")
				'....12 - Avd. for det store forholdet
				Writer.Write(Voucher.Department)
				Writer.Write(",")
				'....13 - KoordinatGP og KoordinatHP for det store forholdet
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....14 Avg...
				Writer.Write(Chr(34))
				' VatCode 0 uses FreeVatCode or "0"; other codes use the cached Vat entry's
				' ExternalVatCode or "3". The result is quoted.
				If Voucher.VatCode = 0 Then
					If Voucher.FreeVatCode <> String.Empty Then
						Writer.Write(Voucher.FreeVatCode)
					Else
						Writer.Write("0")
					End If
				Else
					If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
						Writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
					Else
						Writer.Write("3")
					End If
				End If
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....15 Prosjekt for det store forholdet
				Writer.Write(Voucher.Project)
				Writer.Write(",")
				'....16 Masse3 for det store forholdet
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....17 Masse4 for det store forholdet
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....18 Konto for det lille forholdet
				Writer.Write(0)
				Writer.Write(",")
				'....19 Beløp (re) i standard valuta for det lille forholdet
				Writer.Write(Voucher.Credit)
				Writer.Write(",")
				'....20 Valuta for det lille forholdet
				Writer.Write(0)
				Writer.Write(",")
				'....21 Avd. for det lille forholdet
				Writer.Write(Voucher.Department)
				Writer.Write(",")
				'....22 KoordinatGP og KoordinatHP for det lille forholdet
				Writer.Write(Chr(34))
				' Same lookup as field 14, except that VatCode 0 always writes "0" here and never
				' reads FreeVatCode.
				If Voucher.VatCode = 0 Then
					Writer.Write("0")
				Else
					If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
						Writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode)
					Else
						Writer.Write("3")
					End If
				End If
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....23 Prosjekt for det lille forholdet
				Writer.Write(Voucher.Project)
				Writer.Write(",")
				'....24 Masse3 for det lille forholdet
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....25 Masse4 for det lille forholdet
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....26 Forfallsdato
				Writer.Write(0)
				Writer.Write(",")
				'....27 
				Writer.Write("0.00")
				Writer.Write(",")
				'....28 utviklet form for påminnelsesbrev, dette er ikke i bruk
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....29 Valutadato
				If Voucher.DueDate.HasValue Then
					Writer.Write(Voucher.DueDate.Value.ToString("ddMMyy"))
				Else
					Writer.Write(0)
				End If
				Writer.Write(",")
				'....30 Valutakurs
				Writer.Write("0.00")
				Writer.Write(",")
				'....31 
				Writer.Write(0)
				Writer.Write(",")
				'....32 
				Writer.Write(Chr(34))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....33 Beløp (red) i annen valuta
				Writer.Write(Voucher.AccountingCurrencyAmount.ToString("n", nfi))
				Writer.Write(",")
				'....34 Valutakode
				Writer.Write(Chr(34))
				Writer.Write(GetAccountingCurrencyCode(Voucher.Currency))
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....35 Valutakurs
				Dim cur As Currency = GetCurrency(Voucher.Currency)
				If Not cur Is Nothing Then
					Writer.Write((Voucher.Amount / Voucher.CurrencyAmount * CDec(cur.ExchangeUnit)).ToString("0.00000", nfi))
				Else
					Writer.Write("0.00000")
				End If
				Writer.Write(",")
				'....36 Masse5 for det store forholdet
				Writer.Write("""")
				Writer.Write("""")
				Writer.Write(",")
				'....37 Masse2 for det store forholdet
				Writer.Write(0)
				Writer.Write(",")
				'....38 Valutakodevaluta for det store forholdet
				Writer.Write("""")
				Writer.Write("""")
				Writer.Write(",")
				'....39 - KID-nummer
				Writer.Write("""")
				Writer.Write(Voucher.KidCode)
				Writer.Write(Chr(34))
				Writer.Write(",")
				'....40 Bruksområde
				Writer.Write("""")
				Writer.Write("""")
				Writer.WriteLine()
			End If
		Next

		Writer.Close()
		Return FileName
	End Function

	''' <summary>
	''' Writes to FileName unchanged, with no extension swap, in two passes over the same list. The
	''' first pass emits one "30" customer record per distinct customer number, and the second emits
	''' one "60" record per qualifying voucher. Fields are unquoted, so commas inside text values
	''' are replaced by periods, e.g. "Street 1, floor 2" becomes "Street 1. floor 2".
	''' </summary>
	Private Shared Function UniMicroToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
		Dim Setup As New Setup

		Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
		Dim nfi As New NumberFormatInfo
		nfi.NumberDecimalDigits = 2
		nfi.NumberDecimalSeparator = "."
		nfi.NumberGroupSeparator = String.Empty
		nfi.NegativeSign = "-"

		' Run before the voucher pass, which calls GetAccountingCurrencyCode.
		RefreshCurrencies()


		' Customer numbers already written; a customer on several vouchers gets only its first
		' record.
		Dim CustomerList As New List(Of Integer)

		Dim Voucher As Voucher
		For Each Voucher In Vouchers
			' Skriver kunde
			If Not Voucher.Customer Is Nothing Then
				If Not CustomerList.Contains(Voucher.Customer.CustomerNo) Then
					CustomerList.Add(Voucher.Customer.CustomerNo)

					'Sender-id
					Writer.Write("30")
					Writer.Write(",")
					'kundenr
					Writer.Write(Voucher.Customer.CustomerNo)
					Writer.Write(",")
					'kundenavn
					Writer.Write(Voucher.Customer.Name.Replace(",", "."))
					Writer.Write(",")
					'Adresse 1
					Writer.Write(Voucher.Customer.MailingAddress.Replace(",", "."))
					Writer.Write(",")
					'Adresse 2
					Writer.Write(Voucher.Customer.MailingAddress2.Replace(",", "."))
					Writer.Write(",")
					'Postnr.
					Writer.Write(Voucher.Customer.MailingZip.Replace(",", "."))
					Writer.Write(",")
					'By
					Writer.Write(Voucher.Customer.MailingCity.Replace(",", "."))
					Writer.Write(",")
					'Adresse 1 (til postnr/sted)
					Writer.Write(",")
					'Adresse 2 (til addr. 1)
					Writer.Write(",")
					'Ref. referansens fornavn
					Writer.Write(",")
					'Etternavn
					Writer.Write(",")
					'Arena
					Writer.Write(",")
					'Avdelingsnr.
					Writer.Write(",")
					'Telefon
					Writer.Write(Voucher.Customer.Telephone.Replace(",", "."))
					Writer.Write(",")
					'Telefax
					Writer.Write(Voucher.Customer.Telefax.Replace(",", "."))
					Writer.Write(",")
					'Persnr.
					Writer.Write(",")
					'Modemnr.
					Writer.Write(",")
					'Bankgiro
					Writer.Write(",")
					'Brukerid
					Writer.Write(Voucher.Customer.Telefax.Replace(",", "."))
					Writer.Write(",")
					'Kundenr._1 her skriver du et kundenr eller en dato. Har du ikke et nummer du vil bruke, så la dette låses til 0.
					Writer.Write(Voucher.Customer.CompanyNo.Replace(",", "."))
					Writer.Write(",")
					'Ext _1 En standardtekst: Ingenting i feltet.
					Writer.Write(",")
					'Landkode
					Writer.Write(Voucher.Customer.MailingCountry.Name.Replace(",", "."))
					Writer.Write(",")
					'Valutakode ISO
					Writer.Write(Voucher.Customer.Currency.ISO.Replace(",", "."))


					'slutt på kunde
					Writer.WriteLine()
				End If
			End If
		Next


		'VOUCHER
		For Each Voucher In Vouchers
			' Same filter as the other voucher exports: negative VatCode or an amount rounding to
			' zero is skipped, while customer records above are written regardless.
			If Voucher.VatCode >= 0 AndAlso Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
				'Sender-id
				Writer.Write("60")
				Writer.Write(",")
				'Bilagsnummer
				Writer.Write(Voucher.VoucherNo)
				Writer.Write(",")
				'Dato
				Writer.Write(Voucher.VoucherDate.ToString("ddMMyy"))
				Writer.Write(",")
				'Konto
				Writer.Write(Voucher.Account)
				Writer.Write(",")
				'Avdeling
				Writer.Write(Voucher.Department)
				Writer.Write(",")
				'Prosjekt 
				Writer.Write(Voucher.Project)
				Writer.Write(",")
				'Avgiftskode fmsg.. Blank for Av_artskonti? ..kode 0 for kunder.
				If Voucher.VatCode = 0 Then
					' For VatCode 0, AccountType 0 writes FreeVatCode or "5" and other types write
					' "0"; nonzero codes use the cached ExternalVatCode or "3".
					If Voucher.AccountType = 0 Then 'Kunde
						If Voucher.FreeVatCode <> String.Empty Then
							Writer.Write(Voucher.FreeVatCode.Replace(",", "."))
						Else
							Writer.Write("5")
						End If
					Else
						Writer.Write("0")
					End If
				Else
					If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
						Writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.Replace(",", "."))
					Else
						Writer.Write("3")
					End If
				End If
				Writer.Write(",")
				' Dokt.tekst
				Writer.Write(Voucher.Description.Replace(",", "."))
				Writer.Write(",")
				'Beløp 
				Writer.Write(Voucher.BrtoAmount.ToString("n", nfi))
				Writer.Write(",")

				Writer.Write(",")
				Writer.Write(",")
				Writer.Write(",")
				Writer.Write(",")
				Writer.Write(",")
				'Mnd.
				Writer.Write(Voucher.VoucherDate.Month)
				Writer.Write(",")
				'Faktura/ordrenummer
				If Voucher.AccountType = AccountTypeEnum.Customer Then 'Bilagsnr skal med i feltet ordrenummer.
					Writer.Write(Voucher.VoucherNo)
				End If
				Writer.Write(",")
				'Forfallsdato
				If Voucher.DueDate.HasValue Then
					Writer.Write(Voucher.DueDate.Value.ToString("ddMMyy"))
				End If
				Writer.Write(",")
				'Valutakode
				If Voucher.CurrencyAmount <> 0 Then
					Writer.Write(GetAccountingCurrencyCode(Voucher.Currency).Replace(",", "."))
					Writer.Write(",")
					'Beløp i Valuta
					Writer.Write(Voucher.CurrencyAmount.ToString("n", nfi))
				Else
					Writer.Write(",")
				End If
				Writer.Write(",")
				' Aksjonsstatus
				Writer.Write(Voucher.AcObject)
				Writer.Write(",")

				Writer.WriteLine()
			End If
		Next

		Writer.Close()

		Return FileName
	End Function

	''' <summary>
	''' Writes fixed-width records with no separators to a .txt file, one per voucher that passes
	''' the VatCode and amount filter; field widths follow the inline comments. Each line has a
	''' debit and a credit block, and the voucher's sign decides which one carries the data. Column
	''' positions depend on every value fitting its width, because numeric formats and PadRight only
	''' pad and never shorten.
	''' </summary>
	Private Shared Function ScenarioVouchersToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
		Dim Setup As New Setup

		FileName = Path.ChangeExtension(FileName, ".txt")

		Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

		RefreshCurrencies()

		For Each Voucher In Vouchers
			If Voucher.VatCode >= 0 AndAlso Math.Round(Voucher.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

				' static element, 5
				Writer.Write("00000")

				' voucher year, 4
				Writer.Write(Voucher.VoucherDate.Year.ToString("0000"))

				' voucher period, 2
				Writer.Write(Voucher.VoucherDate.Month.ToString("00"))

				' voucher number, 8
				Writer.Write(Voucher.VoucherNo.ToString("00000000"))

				' voucher date, 8
				Writer.Write(Voucher.VoucherDate.ToString("yyyyMMdd"))

				' due date, 8
				If Voucher.DueDate.HasValue Then
					Writer.Write(Voucher.DueDate.Value.ToString("yyyyMMdd"))
				Else
					Writer.Write("00000000")
				End If

				' debit side and credit side: account, amount due, VAT indicator, department, project, controller
				If Voucher.AccountType = AccountTypeEnum.Customer Then
					If Voucher.Amount < 0 Then ' a credit note
						Writer.Write("00000000")
						Writer.Write("000000000000")
						Writer.Write("0")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("00001500")
						Writer.Write(Voucher.Account.ToString("000000000000"))
						Writer.Write("0")
						' PadRight left-aligns and fills with spaces, so department 42 becomes
						' "42" plus eight spaces.
						Writer.Write(Voucher.Department.ToString.PadRight(10))
						Writer.Write(Voucher.Project.ToString.PadRight(10))
						Writer.Write(Voucher.AcObject.ToString.PadRight(10))
						Writer.Write("          ")

						' voucher number
						Writer.Write(Voucher.VoucherNo.ToString("0000000000"))

						' voucher type
						If Setup.VoucherTypeCreditNote = String.Empty Then
							Writer.Write("02")
						Else
							' PadLeft and Substring force exactly two characters: "5" becomes "05"
							' and "123" becomes "12"; an empty setting uses the default "02".
							Writer.Write(Setup.VoucherTypeCreditNote.PadLeft(2, "0"c).Substring(0, 2))
						End If
					Else ' invoice
						Writer.Write("00001500")
						Writer.Write(Voucher.Account.ToString("000000000000"))
						Writer.Write("0")
						Writer.Write(Voucher.Department.ToString.PadRight(10))
						Writer.Write(Voucher.Project.ToString.PadRight(10))
						Writer.Write(Voucher.AcObject.ToString.PadRight(10))
						Writer.Write("          ")
						Writer.Write("00000000")
						Writer.Write("000000000000")
						Writer.Write("0")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")

						' voucher number
						Writer.Write(Voucher.VoucherNo.ToString("0000000000"))

						' voucher type
						If Setup.VoucherTypeInvoice = String.Empty Then
							Writer.Write("01")
						Else
							Writer.Write(Setup.VoucherTypeInvoice.PadLeft(2, "0"c).Substring(0, 2))
						End If
					End If
				Else
					' For other accounts the data block uses Voucher.Credit or Voucher.Debit as
					' the account. Its VAT character is the first character of the external code
					' or "3" when VatCode is positive, otherwise the first character of
					' FreeVatCode or "0".
					If Voucher.Amount < 0 Then ' a credit note
						Writer.Write("00000000")
						Writer.Write("000000000000")
						Writer.Write("0")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write(Voucher.Credit.ToString("00000000"))
						Writer.Write("000000000000")
						If Voucher.VatCode > 0 Then
							If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
								Writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.Substring(0, 1))
							Else
								Writer.Write("3")
							End If
						Else
							If Voucher.FreeVatCode <> String.Empty Then
								Writer.Write(Voucher.FreeVatCode.Substring(0, 1))
							Else
								Writer.Write("0")
							End If
						End If
						Writer.Write(Voucher.Department.ToString.PadRight(10))
						Writer.Write(Voucher.Project.ToString.PadRight(10))
						Writer.Write(Voucher.AcObject.ToString.PadRight(10))
						Writer.Write("          ")
					Else ' invoice
						Writer.Write(Voucher.Debit.ToString("00000000"))
						Writer.Write("000000000000")
						If Voucher.VatCode > 0 Then
							If Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode <> String.Empty Then
								Writer.Write(Cache(Of Vat).GetID(Voucher.VatCode).ExternalVatCode.Substring(0, 1))
							Else
								Writer.Write("3")
							End If
						Else
							If Voucher.FreeVatCode <> String.Empty Then
								Writer.Write(Voucher.FreeVatCode.Substring(0, 1))
							Else
								Writer.Write("0")
							End If
						End If
						Writer.Write(Voucher.Department.ToString.PadRight(10))
						Writer.Write(Voucher.Project.ToString.PadRight(10))
						Writer.Write(Voucher.AcObject.ToString.PadRight(10))
						Writer.Write("          ")
						Writer.Write("00000000")
						Writer.Write("000000000000")
						Writer.Write("0")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
						Writer.Write("          ")
					End If

					' voucher number
					Writer.Write(Voucher.VoucherNo.ToString("0000000000"))

					' voucher type
					If Setup.VoucherTypeGeneral = String.Empty Then
						Writer.Write("15")
					Else
						Writer.Write(Setup.VoucherTypeGeneral.PadLeft(2, "0"c).Substring(0, 2))
					End If
				End If

				' text, 20
				Writer.Write(Voucher.Description.PadRight(20).Substring(0, 20))

				' amount, price
				Writer.Write((Voucher.AccountingBrtoAmount * 100).ToString("000000000000"))

				' quantity, 11
				Writer.Write("00000000000")

				' amount, 13
				Writer.Write((Voucher.AccountingCurrencyAmount * 100).ToString("0000000000000"))

				' currency, 3
				Writer.Write(GetAccountingCurrencyCode(Voucher.Currency).PadRight(3).Substring(0, 3))

				' kid code, 25
				If Not Voucher.KidCode Is Nothing Then
					Writer.Write(Voucher.KidCode.PadRight(25))
				Else
					Writer.Write(New String(Chr(0), 25))
				End If

				' future use, 5
				Writer.Write("00000")

				' Both branches write 195 characters: four 35-wide fields, then 8, 27 and 20. The
				' fourth 35-wide field is always blank.
				If Voucher.Customer Is Nothing Then
					Writer.Write(New String(" "c, 35))
					Writer.Write(New String(" "c, 35))
					Writer.Write(New String(" "c, 35))
					Writer.Write(New String(" "c, 35))
					Writer.Write(New String(" "c, 8))
					Writer.Write(New String(" "c, 27))
					Writer.Write(New String(" "c, 20))
				Else
					Writer.Write(Voucher.Customer.Name.PadRight(35).Substring(0, 35))
					Writer.Write(Voucher.Customer.MailingAddress.PadRight(35).Substring(0, 35))
					Writer.Write(Voucher.Customer.MailingAddress2.PadRight(35).Substring(0, 35))
					Writer.Write(New String(" "c, 35))
					Writer.Write(Voucher.Customer.MailingZip.PadRight(8).Substring(0, 8))
					Writer.Write(Voucher.Customer.MailingCity.PadRight(27).Substring(0, 27))
					Writer.Write(Voucher.Customer.CompanyNo.PadRight(20).Substring(0, 20))
				End If

				' The line ends after the customer block; no trailing field separator is written.
				Writer.WriteLine()
			End If
		Next

		Writer.Close()

		Return FileName
	End Function

End Class
