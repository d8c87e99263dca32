' Writes voucher lists and their customers to accounting import files: one fixed-width text
' layout, two semicolon-separated layouts, two XML layouts and one quoted customer list with
' header directives. Each function replaces the extension of the given file name, writes every
' qualifying voucher or each customer, closes its writer and returns the written path. Voucher
' types come from a new Setup instance, and VAT codes come from Cache(Of Vat) lookups of
' ExternalVatCode, with FreeVatCode used when VatCode is 0. All three voucher writers skip
' vouchers with a negative VatCode, and the functions share no state.
Imports System.IO
Imports System.Xml
Imports PELLANOR

Partial Public Class ElectronicVouchers

	''' <summary>
	''' Writes one fixed-width line per voucher. A positive amount writes the filled debit block
	''' first and then a blank credit block. A negative amount writes the blank block first.
	''' Customer lines put account 1500 in the 8-digit account field, and the voucher's Credit or
	''' Debit value goes in the 12-digit field after it.
	''' </summary>
	Private Shared Function ZiriusVouchersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
		Dim accountingSetup = New Setup()
		FileName = Path.ChangeExtension(FileName, ".txt")
		Dim textWriter As StreamWriter = New StreamWriter(FileName, False, Text.Encoding.GetEncoding(1252))
		For Each v As Voucher In Vouchers
			' The amount is rounded away from zero at two decimals. An amount of 0.004 becomes
			' 0.00 and its voucher is skipped, while 0.005 becomes 0.01 and is written.
			If (v.VatCode >= 0 AndAlso Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0) Then
				textWriter.Write("00001")
				textWriter.Write(v.VoucherDate.Year.ToString("0000"))
				textWriter.Write(v.VoucherDate.Month.ToString("00"))
				' PadLeft only widens the value. VoucherNo 123 becomes "00000123", but a number
				' longer than 8 digits is kept whole and moves every later column.
				textWriter.Write(v.VoucherNo.ToString().PadLeft(8, "0"c))
				textWriter.Write(v.VoucherDate.ToString("yyyyMMdd"))

				If (v.DueDate.HasValue) Then
					textWriter.Write(v.DueDate.Value.ToString("yyyyMMdd"))
				Else
					' Eight zeros keep the column width when there is no due date.
					textWriter.Write("00000000")
				End If

				' The blank block is 8 zeros, 12 zeros and 41 spaces, which is 61 characters. The
				' filled block is also 61 characters: account 8, number 12, VAT 1, department 10,
				' project 10 and 20 spaces.
				If (v.Amount < 0) Then
					textWriter.Write(New String("0"c, 8))
					textWriter.Write(New String("0"c, 12))
					textWriter.Write(New String(" "c, 41))

					If (v.AccountType = AccountTypeEnum.Customer) Then
						textWriter.Write(1500.ToString().PadLeft(8, "0"c))
						textWriter.Write(v.Credit.ToString().PadLeft(12, "0"c))
					Else
						textWriter.Write(v.Credit.ToString().PadLeft(8, "0"c))
						textWriter.Write(0.ToString().PadLeft(12, "0"c))
					End If

					' With VatCode 0, the first character of FreeVatCode is used, or "0" when
					' FreeVatCode is empty or Nothing, since VB treats Nothing as equal to
					' String.Empty. Otherwise the ExternalVatCode is padded to at least one
					' character and cut to one, so an empty code gives "0" and "25" gives "2".
					If (v.VatCode = 0) Then
						If (Not v.FreeVatCode = String.Empty) Then
							textWriter.Write(v.FreeVatCode.Substring(0, 1))
						Else
							textWriter.Write("0")
						End If
					Else
						textWriter.Write(Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadLeft(1, "0"c).Substring(0, 1))
					End If

					textWriter.Write(v.Department.ToString().PadRight(10, " "c))
					textWriter.Write(v.Project.ToString().PadRight(10, " "c))
					textWriter.Write(New String(" "c, 20))
				Else
					If (v.AccountType = AccountTypeEnum.Customer) Then
						textWriter.Write(1500.ToString().PadLeft(8, "0"c))
						textWriter.Write(v.Debit.ToString().PadLeft(12, "0"c))
					Else
						textWriter.Write(v.Debit.ToString().PadLeft(8, "0"c))
						textWriter.Write(0.ToString().PadLeft(12, "0"c))
					End If

					If (v.VatCode = 0) Then
						If (Not v.FreeVatCode = String.Empty) Then
							textWriter.Write(v.FreeVatCode.Substring(0, 1))
						Else
							textWriter.Write("0")
						End If
					Else
						textWriter.Write(Cache(Of Vat).GetID(v.VatCode).ExternalVatCode.PadLeft(1, "0"c).Substring(0, 1))
					End If

					textWriter.Write(v.Department.ToString().PadRight(10, " "c))
					textWriter.Write(v.Project.ToString().PadRight(10, " "c))
					textWriter.Write(New String(" "c, 20))
					textWriter.Write(New String("0"c, 8))
					textWriter.Write(New String("0"c, 12))
					textWriter.Write(New String(" "c, 41))
				End If

				' A 10-digit reference and a 2-character voucher type follow. Customer lines
				' repeat the voucher number and pick the credit-note or invoice type by the sign
				' of Amount. Other lines write zeros and the general type. Each type is padded and
				' cut to two characters, so "1" becomes "01" and "123" becomes "12".
				If (v.AccountType = AccountTypeEnum.Customer) Then
					textWriter.Write(v.VoucherNo.ToString().PadLeft(10, "0"c))

					If (v.Amount < 0) Then
						textWriter.Write(accountingSetup.VoucherTypeCreditNote.PadLeft(2, "0"c).Substring(0, 2))
					Else
						textWriter.Write(accountingSetup.VoucherTypeInvoice.PadLeft(2, "0"c).Substring(0, 2))
					End If
				Else
					textWriter.Write(New String("0"c, 10))
					textWriter.Write(accountingSetup.VoucherTypeGeneral.PadLeft(2, "0"c).Substring(0, 2))
				End If

				textWriter.Write(v.Description.PadRight(20, " "c).Substring(0, 20))
				' The gross amount is written in hundredths in 12 digits, so 1234.5 becomes
				' "000000123450". A negative value gets a leading minus from the custom format,
				' which makes the field 13 characters long.
				textWriter.Write((v.AccountingBrtoAmount * 100).ToString("000000000000"))
				textWriter.Write(New String("0"c, 11))
				textWriter.Write(New String("0"c, 13))
				textWriter.Write("   ")

				' A KID that is Nothing and a KID that is empty both produce 25 spaces.
				If (v.KidCode IsNot Nothing) Then
					textWriter.Write(v.KidCode.PadRight(25, " "c).Substring(0, 25))
				Else
					textWriter.Write(New String(" "c, 25))
				End If

				textWriter.Write("     ")

				' Quotes are removed and each field is fixed at its width, giving 175 characters
				' in all. Without a customer the line ends after the five spaces, so line lengths
				' differ.
				If (v.Customer IsNot Nothing) Then
					textWriter.Write(v.Customer.Name.Replace("""", "").PadRight(35, " "c).Substring(0, 35))
					textWriter.Write(v.Customer.MailingAddress.Replace("""", "").PadRight(35, " "c).Substring(0, 35))
					textWriter.Write(v.Customer.MailingAddress2.Replace("""", "").PadRight(35, " "c).Substring(0, 35))
					textWriter.Write(New String(" "c, 35))
					textWriter.Write(v.Customer.MailingZip.Replace("""", "").PadRight(8, " "c).Substring(0, 8))
					textWriter.Write(v.Customer.MailingCity.Replace("""", "").PadRight(27, " "c).Substring(0, 27))
				End If

				textWriter.WriteLine()
			End If
		Next
		' Closing the writer flushes the buffered text to the file.
		textWriter.Close()

		Return FileName
	End Function

	''' <summary>
	''' ChangeExtension adds a period before "Cus.xml", so "journal.dat" becomes "journal.Cus.xml".
	''' </summary>
	Private Shared Function MamutCustomersToDisk(ByVal FileName As String, ByVal Vouchers As List(Of Voucher)) As String
		FileName = System.IO.Path.ChangeExtension(FileName, "Cus.xml")

		' Code page 28591 is ISO-8859-1, unlike the Windows-1252 text files.
		Dim xmlOut As New XmlTextWriter(FileName, System.Text.Encoding.GetEncoding(28591))
		xmlOut.Formatting = Formatting.Indented

		xmlOut.WriteStartDocument()

		xmlOut.WriteStartElement("GBACX10")

		xmlOut.WriteStartElement("CUSTOMERLIST")

		' Customers are deduplicated by CustomerNo, and the first voucher that names a customer
		' decides the data written for it.
		Dim currentCustomers As New List(Of Integer)

		For Each v As Voucher In Vouchers
			If v.Customer IsNot Nothing Then
				If Not currentCustomers.Contains(v.Customer.CustomerNo) Then
					currentCustomers.Add(v.Customer.CustomerNo)
					xmlOut.WriteStartElement("CUSTOMER")

					xmlOut.WriteElementString("CONTID", v.Customer.CustomerNo)
					xmlOut.WriteElementString("CONTNAME", v.Customer.Name)
					xmlOut.WriteElementString("STREET", v.Customer.MailingAddress)
					xmlOut.WriteElementString("ZIPCODE", v.Customer.MailingZip)
					xmlOut.WriteElementString("CITY", v.Customer.MailingCity)
					xmlOut.WriteElementString("PHONE1", v.Customer.Telephone)
					xmlOut.WriteElementString("FAX1", v.Customer.Telefax)
					xmlOut.WriteElementString("EMAIL", v.Customer.Email)

					xmlOut.WriteEndElement()
				End If
			End If
		Next

		' WriteEndDocument closes the CUSTOMERLIST and GBACX10 elements that are still open.
		xmlOut.WriteEndDocument()

		xmlOut.Close()

		Return FileName
	End Function

	''' <summary>
	''' Writes one semicolon-separated GBAC15 line per distinct CustomerNo, built through MakeFields
	''' from a 30-slot array. Slots that are not assigned stay Nothing.
	''' </summary>
	Private Shared Function GBAC15CustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
		FileName = Path.ChangeExtension(FileName, "Cus.txt")
		Dim writer As StreamWriter = New StreamWriter(FileName, False, Text.Encoding.GetEncoding(1252))
		Dim currentCustomers As List(Of Integer) = New List(Of Integer)()

		For Each v As Voucher In Vouchers
			If (v.Customer IsNot Nothing) Then
				If (Not currentCustomers.Contains(v.Customer.CustomerNo)) Then
					Dim fields(29) As String
					currentCustomers.Add(v.Customer.CustomerNo)
					fields(0) = "GBAC15"
					With v.Customer
						fields(1) = .CustomerNo
						fields(2) = .Name
						fields(3) = .MailingAddress
						fields(4) = .MailingZip
						fields(5) = .MailingCity
						fields(8) = .Telephone
						fields(9) = .Telefax
						fields(10) = .Email
						fields(28) = UBL.GetOnlyDigits(.CompanyNo)

						' Contains is case-sensitive, so slot 29 is filled only when CompanyNo
						' holds a lowercase "mva". Slot 28 is filled for every customer.
						If .CompanyNo.Contains("mva") Then fields(29) = UBL.GetOnlyDigits(.CompanyNo)

					End With
					writer.WriteLine(MakeFields(";"c, fields))
				End If
			End If
		Next

		writer.Close()

		Return FileName
	End Function

	''' <summary>
	''' Writes one GBAT10 semicolon line per voucher with VatCode 0 or higher. The list is sorted in
	''' place, so the caller also sees it reordered. AR10Format leaves the default VAT code empty
	''' and swaps the project and department columns.
	''' </summary>
	Private Shared Function MamutVouchersToDisk(FileName As String, Vouchers As List(Of Voucher), CustomerAccount As String, Optional AR10Format As Boolean = False) As String
		Dim accountingSetup = New Setup()
		FileName = Path.ChangeExtension(FileName, ".txt")
		Dim textWriter As StreamWriter = New StreamWriter(FileName, False, Text.Encoding.GetEncoding(1252))
		' With these settings the "n" format gives two decimals, a dot and no grouping, so 1234.5
		' becomes "1234.50" and -12 becomes "-12.00".
		Dim numberInfo As Globalization.NumberFormatInfo = New Globalization.NumberFormatInfo()
		numberInfo.NumberDecimalDigits = 2
		numberInfo.NumberDecimalSeparator = "."
		numberInfo.NumberGroupSeparator = String.Empty
		numberInfo.NegativeSign = "-"
		Vouchers.Sort()
		' lastVoucherNo starts at 0, so a first voucher numbered 0 reuses the initial type "1"
		' instead of choosing one. lastVoucherType is a String, and the integer 1 assigned to it
		' becomes "1".
		Dim lastVoucherNo As Integer
		Dim lastVoucherType As String = 1

		Dim custAcc As Integer
		Integer.TryParse(CustomerAccount, custAcc)
		' A CustomerAccount that is not a number, is empty or is 0 falls back to account 1510.
		If custAcc = 0 Then custAcc = 1510

		For Each v As Voucher In Vouchers
			If v.VatCode >= 0 Then
				textWriter.Write("GBAT10")
				textWriter.Write(";")
				textWriter.Write(v.VoucherNo)
				textWriter.Write(";")
				textWriter.Write(v.VoucherDate.ToString("yyyyMMdd"))
				textWriter.Write(";")
				' The type is chosen only when the voucher number changes, and later lines with
				' the same number repeat it. This works only when lines of one voucher are next to
				' each other, which is why the list is sorted first.
				If v.VoucherNo <> lastVoucherNo Then
					' Customer lines from the invoice journal take the credit-note type when
					' Amount is negative and the invoice type otherwise. All other lines take the
					' general type. An empty Setup value falls back to 1.
					If v.VoucherOrigin = VoucherOriginEnum.InvoiceJournal AndAlso v.AccountType = AccountTypeEnum.Customer Then
						If v.Amount < 0 Then
							If accountingSetup.VoucherTypeCreditNote = String.Empty Then
								textWriter.Write(1)
								lastVoucherType = 1
							Else
								textWriter.Write(accountingSetup.VoucherTypeCreditNote)
								lastVoucherType = accountingSetup.VoucherTypeCreditNote
							End If
						Else
							If accountingSetup.VoucherTypeInvoice = String.Empty Then
								textWriter.Write(1)
								lastVoucherType = 1
							Else
								textWriter.Write(accountingSetup.VoucherTypeInvoice)
								lastVoucherType = accountingSetup.VoucherTypeInvoice
							End If
						End If
					Else
						If accountingSetup.VoucherTypeGeneral = String.Empty Then
							textWriter.Write(1)
							lastVoucherType = 1
						Else
							textWriter.Write(accountingSetup.VoucherTypeGeneral)
							lastVoucherType = accountingSetup.VoucherTypeGeneral
						End If
					End If

					lastVoucherNo = v.VoucherNo
				Else
					textWriter.Write(lastVoucherType)
				End If
				textWriter.Write(";")
				' Month and Year are written without padding, so March is written as "3".
				textWriter.Write(Month(v.VoucherDate))
				textWriter.Write(";")
				textWriter.Write(Year(v.VoucherDate))
				textWriter.Write(";")
				' Customer lines post to the collective account, and the voucher's own Account
				' moves to the customer-number column after the amount.
				If v.AccountType = AccountTypeEnum.Customer Then
					textWriter.Write(custAcc)
				Else
					textWriter.Write(v.Account)
				End If
				textWriter.Write(";")
				If v.VatCode = 0 Then
					If Not v.FreeVatCode = String.Empty Then
						textWriter.Write(v.FreeVatCode)
					Else
						If Not AR10Format Then textWriter.Write("1")
					End If
				Else
					' The external code is written whole here, not cut to one character as in the
					' fixed-width layout.
					textWriter.Write(Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
				End If
				textWriter.Write(";")
				textWriter.Write(v.BrtoAmount.ToString("n", numberInfo))
				textWriter.Write(";")
				' Each branch writes exactly five separators, so the columns after it line up
				' whether or not there is a customer or address.
				If v.AccountType = AccountTypeEnum.Customer Then
					textWriter.Write(v.Account)
					textWriter.Write(";")
					textWriter.Write(";")

					If v.Customer IsNot Nothing AndAlso v.Customer.ID > 0 Then
						textWriter.Write(v.Customer.Name)
						textWriter.Write(";")
						textWriter.Write(v.Customer.MailingAddress)
						textWriter.Write(";")
						textWriter.Write(v.Customer.MailingZip)
						textWriter.Write(";")
						textWriter.Write(v.Customer.MailingCity)
					Else
						textWriter.Write(";")  'navn på kunden
						textWriter.Write(";")  'poststed
						textWriter.Write(";")  'postnr
					End If
				Else
					textWriter.Write(";")  'kundenr
					textWriter.Write(";")  'navn på kunden
					textWriter.Write(";")  'poststed
					textWriter.Write(";")  'poststed
					textWriter.Write(";")  'postnr
				End If
				textWriter.Write(";")
				' Both branches write two separators, so a missing due date leaves the order
				' number, KID and date columns empty.
				If v.DueDate.HasValue Then
					textWriter.Write(v.VoucherNo) '"ORDREnr"
					textWriter.Write(";")
					textWriter.Write(v.KidCode) 'KID
					textWriter.Write(";")
					textWriter.Write(v.DueDate.Value.ToString("yyyyMMdd")) 'Forfallsdato
				Else
					textWriter.Write(";")  '"ORDREnr"
					textWriter.Write(";")  'KID
				End If
				textWriter.Write(";")  'Betalingsbetingelser
				textWriter.Write(";")  'Moms rate
				textWriter.Write(";")  'Vareeier
				' The description fills both the first and second description columns, and the
				' third is left empty.
				textWriter.Write(v.Description)
				textWriter.Write(";")
				textWriter.Write(v.Description)
				textWriter.Write(";")
				textWriter.Write(";")    'Beskrivelse 3
				' Values of zero or below leave the project or department column empty. AR10 puts
				' the department column first.
				If Not AR10Format Then
					If v.Project > 0 Then textWriter.Write(v.Project)
					textWriter.Write(";")
					If v.Department > 0 Then textWriter.Write(v.Department)
				Else
					If v.Department > 0 Then textWriter.Write(v.Department)
					textWriter.Write(";")
					If v.Project > 0 Then textWriter.Write(v.Project)
				End If
				textWriter.Write(";")   'Korreksjonsort
				textWriter.Write(";")   'Produkt linje
				' The unit type "T" is followed by the amount again, and the line ends with a
				' trailing separator.
				textWriter.Write("T")   '"Enhetstype"
				textWriter.Write(";")
				textWriter.Write(v.BrtoAmount.ToString("n", numberInfo))
				textWriter.WriteLine(";")
			End If
		Next
		textWriter.Close()

		Return FileName
	End Function

	''' <summary>
	''' Writes one XML document: a DefaultValue header, a Customer element for each distinct
	''' CustomerNo, and one Transaction bundle of Voucher elements. The customer section does not
	''' check VatCode, while the vouchers do.
	''' </summary>
	Private Shared Function DIDataToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
		Dim accountingSetup = New Setup()
		FileName = Path.ChangeExtension(FileName, ".xml")

		Dim xmlOut As XmlTextWriter = New XmlTextWriter(FileName, Text.Encoding.GetEncoding(28591))
		xmlOut.WriteStartDocument()
		xmlOut.WriteStartElement("DISYSTEMER")
		xmlOut.WriteStartElement("DefaultValue")
		xmlOut.WriteElementString("Operation", "ChangeOrNew")
		xmlOut.WriteElementString("Control", "Yes")
		xmlOut.WriteElementString("System", "DI-Regnskap")
		xmlOut.WriteElementString("Register", "Transaction")
		xmlOut.WriteEndElement()

		Dim currentCustomers As List(Of Integer) = New List(Of Integer)()

		For Each v As Voucher In Vouchers
			If (v.Customer IsNot Nothing) Then
				If (Not currentCustomers.Contains(v.Customer.CustomerNo)) Then
					currentCustomers.Add(v.Customer.CustomerNo)
					xmlOut.WriteStartElement("Customer")
					xmlOut.WriteElementString("AccountNumber", v.Customer.CustomerNo)
					xmlOut.WriteElementString("AccountName", v.Customer.Name)
					xmlOut.WriteElementString("Address1", v.Customer.MailingAddress)
					xmlOut.WriteElementString("Address2", v.Customer.MailingAddress2)
					xmlOut.WriteElementString("PostalCode", v.Customer.MailingZip)
					xmlOut.WriteElementString("City", v.Customer.MailingCity)
					xmlOut.WriteElementString("Phone", v.Customer.Telephone)
					xmlOut.WriteElementString("Fax", v.Customer.Telefax)
					xmlOut.WriteEndElement()
				End If
			End If
		Next

		xmlOut.WriteStartElement("Transaction")
		xmlOut.WriteElementString("Bundle", 1)
		xmlOut.WriteElementString("BundleDescription", "GaldeRel journal")
		' The period is the last day of the first voucher's month, in ddMMyy form. For example,
		' February of a leap year gives day 29. An empty list throws at this point, after the
		' customer section has already been written.
		xmlOut.WriteElementString("AccountingPeriod", New Date(Vouchers(0).VoucherDate.Year, Vouchers(0).VoucherDate.Month, Date.DaysInMonth(Vouchers(0).VoucherDate.Year, Vouchers(0).VoucherDate.Month)).ToString("ddMMyy"))
		' BundleDate is the export day, not a voucher date.
		xmlOut.WriteElementString("BundleDate", Date.Today.ToString("ddMMyyyy"))
		Dim numberInfo As New Globalization.NumberFormatInfo()
		numberInfo.NumberDecimalDigits = 2
		numberInfo.NumberDecimalSeparator = "."
		numberInfo.NumberGroupSeparator = String.Empty
		numberInfo.NegativeSign = "-"

		For Each v As Voucher In Vouchers
			If v.VatCode >= 0 Then
				xmlOut.WriteStartElement("Voucher")
				' Unlike the semicolon layout, every customer line is typed by the sign of Amount,
				' without checking VoucherOrigin. The fallbacks are 2 for credit notes and 1 for
				' invoice and general types.
				If v.AccountType = AccountTypeEnum.Customer Then
					If v.Amount < 0 Then
						If accountingSetup.VoucherTypeCreditNote = String.Empty Then
							xmlOut.WriteElementString("VoucherKind", 2)
						Else
							xmlOut.WriteElementString("VoucherKind", accountingSetup.VoucherTypeCreditNote)
						End If
					Else
						If accountingSetup.VoucherTypeInvoice = String.Empty Then
							xmlOut.WriteElementString("VoucherKind", 1)
						Else
							xmlOut.WriteElementString("VoucherKind", accountingSetup.VoucherTypeInvoice)
						End If
					End If
				Else
					If accountingSetup.VoucherTypeGeneral = String.Empty Then
						xmlOut.WriteElementString("VoucherKind", 1)
					Else
						xmlOut.WriteElementString("VoucherKind", accountingSetup.VoucherTypeGeneral)
					End If
				End If
				xmlOut.WriteElementString("VoucherNumber", v.VoucherNo)
				xmlOut.WriteElementString("VoucherDate", v.VoucherDate.ToString("ddMMyyyy"))
				If v.DueDate.HasValue Then xmlOut.WriteElementString("DueDate", v.DueDate.Value.ToString("ddMMyyyy"))
				' The fallbacks here are 9 for VatCode 0 with no FreeVatCode, and 1 for an empty
				' ExternalVatCode.
				If v.VatCode = 0 Then
					If Not v.FreeVatCode = String.Empty Then
						xmlOut.WriteElementString("TaxCode", v.FreeVatCode)
					Else
						xmlOut.WriteElementString("TaxCode", 9)
					End If
				Else
					If Not Cache(Of Vat).GetID(v.VatCode).ExternalVatCode = String.Empty Then
						xmlOut.WriteElementString("TaxCode", Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
					Else
						xmlOut.WriteElementString("TaxCode", 1)
					End If
				End If
				xmlOut.WriteElementString("VoucherText", v.Description)
				' Optional elements are left out when they are empty, zero or below zero. A KID of
				' Nothing compares equal to String.Empty, so it is also left out.
				If Not v.KidCode = String.Empty Then xmlOut.WriteElementString("KID", v.KidCode)
				If v.Department > 0 Then xmlOut.WriteElementString("DepartmentNumber", v.Department)
				If v.Debit > 0 Then xmlOut.WriteElementString("DebitAccountNumber", v.Debit)
				If v.Credit > 0 Then xmlOut.WriteElementString("CreditAccountNumber", v.Credit)
				' This amount uses AccountingBrtoAmount, while the semicolon layout writes
				' BrtoAmount.
				xmlOut.WriteElementString("Amount", v.AccountingBrtoAmount.ToString("n", numberInfo))
				If v.Project > 0 Then xmlOut.WriteElementString("ProjectNumber", v.Project)
				If v.InvoiceNo <> 0 Then xmlOut.WriteElementString("SupplierInvoiceNumber", v.InvoiceNo)
				xmlOut.WriteEndElement()
			End If
		Next

		' This closes Transaction, and WriteEndDocument then closes DISYSTEMER.
		xmlOut.WriteEndElement()
		xmlOut.WriteEndDocument()
		xmlOut.Close()

		Return FileName
	End Function

	''' <summary>
	''' Writes two import directives, then one line of space-separated quoted values per voucher
	''' that has a customer. Customers are not deduplicated, so a customer on three vouchers gives
	''' three lines. VisitingAddress fills the Ad2 column named in the header.
	''' </summary>
	Private Shared Function BusinessCustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
		FileName = Path.ChangeExtension(FileName, "Cus.txt")
		Dim writer As StreamWriter = New StreamWriter(FileName, False, Text.Encoding.GetEncoding(1252))
		writer.WriteLine("@IMPORT_METHOD(1)")
		writer.WriteLine("@Actor (=CustNo, Nm, Ad1, Ad2, PNo, PArea, Phone)")
		Dim CustomersAdded As Boolean

		For Each v As Voucher In Vouchers
			If (v.Customer IsNot Nothing) Then
				CustomersAdded = True
				writer.Write(""""c)
				writer.Write(v.Customer.CustomerNo)
				writer.Write(""" """)
				writer.Write(v.Customer.Name)
				writer.Write(""" """)
				writer.Write(v.Customer.MailingAddress)
				writer.Write(""" """)
				writer.Write(v.Customer.VisitingAddress)
				writer.Write(""" """)
				writer.Write(v.Customer.MailingZip)
				writer.Write(""" """)
				writer.Write(v.Customer.MailingCity)
				writer.Write(""" """)
				writer.Write(v.Customer.Telephone)
				writer.Write(""""c)
				writer.WriteLine()
			End If
		Next

		writer.Close()

		' The file is written even when no voucher has a customer, but in that case Nothing is
		' returned instead of the path.
		If CustomersAdded Then
			Return FileName
		Else
			Return Nothing
		End If
	End Function

End Class
