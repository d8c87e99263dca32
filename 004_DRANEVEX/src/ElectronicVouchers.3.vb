' Posts a journal's vouchers to an accounting service in one of two ways. SendToPowerOfficeGoApi
' connects with a client key and loads the service's ledger accounts, departments and projects. It
' then builds voucher objects from the entries, checking each line against that data, and only
' after that posts them one by one, reversing the already posted ones if a later post fails.
' SendToAltalioApi instead gathers every entry, with the customers, projects, departments, objects and
' currencies it refers to, into one bundle and sends it in a single call. Both return Nothing on
' success and report problems by throwing, mostly as WarningException with a Norwegian message.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports PELLANOR

Partial Public Class ElectronicVouchers

	''' <summary>
	''' Works in two passes. The first loop validates and builds all vouchers, creating missing
	''' customers (and, for cash and web journals, projects) on the way, and throws before anything
	''' is posted; the second loop posts. Customers and projects created in the first pass are not
	''' part of the reversal. The branch is picked from the first entry's origin, so the list must
	''' hold at least one entry, and all entries are handled as that origin.
	''' </summary>
	Private Shared Function SendToPowerOfficeGoApi(ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer, ByVal clientKey As String) As String

		Dim bo As New PowerOfficeGo
		bo.Connect(clientKey)

		' VAT codes accepted on a ledger account that is not locked to a VAT code; any other code
		' set on such an account is rejected in both branches.
		Dim vatCodesOnAccountWithoutVatSetting As New List(Of String)
		vatCodesOnAccountWithoutVatSetting.Add("0")
		vatCodesOnAccountWithoutVatSetting.Add("3")
		vatCodesOnAccountWithoutVatSetting.Add("5")
		vatCodesOnAccountWithoutVatSetting.Add("6")
		vatCodesOnAccountWithoutVatSetting.Add("7")
		vatCodesOnAccountWithoutVatSetting.Add("31")
		vatCodesOnAccountWithoutVatSetting.Add("32")
		vatCodesOnAccountWithoutVatSetting.Add("33")
		vatCodesOnAccountWithoutVatSetting.Add("51")
		vatCodesOnAccountWithoutVatSetting.Add("52")

		' Keyed by account code for the lookups in both branches; Add throws if the service
		' returns the same code twice.
		Dim glAccounts As New Dictionary(Of String, PowerOfficeGo.GeneralLedgerAccount)
		For Each glAccount In bo.GetGeneralLedgerAccounts
			glAccounts.Add(glAccount.Code, glAccount)
		Next

		' Department and project codes held as strings, so line codes are compared as text against
		' these sets.
		Dim poDepartments As New HashSet(Of String)
		For Each poDepartment In bo.GetDepartments
			poDepartments.Add(poDepartment.Code)
		Next

		Dim poProjects As New HashSet(Of String)
		For Each poProject In bo.GetProjects
			poProjects.Add(poProject.Code)
		Next

		' Read only for PostVat, which decides whether vouchers get an external import reference.
		Dim setupInfo As New Setup

		Select Case vouchers(0).VoucherOrigin
			Case VoucherOriginEnum.CashJournal, VoucherOriginEnum.WebJournal

				Dim ar As New List(Of PowerOfficeGo.CashJournalVoucher)
				' Entries are grouped into one voucher per run of equal VoucherNo, so they must be
				' ordered by voucher number: entries numbered 7, 7, 8, 7 give three vouchers. The
				' -1 start value forces a new voucher for the first kept entry.
				Dim voucherNo As Integer = -1
				Dim jv As PowerOfficeGo.CashJournalVoucher = Nothing

				For Each entry In vouchers
					' Skips entries with a negative VAT code and entries whose amount rounds to
					' zero at two decimals: 0.004 is skipped, while 0.005 rounds away from zero to
					' 0.01 and is kept. Skipped entries never open a voucher.
					If entry.VatCode >= 0 AndAlso Math.Round(entry.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

						If entry.VoucherNo <> voucherNo Then
							jv = New PowerOfficeGo.CashJournalVoucher
							Select Case entry.VoucherOrigin
								Case VoucherOriginEnum.CashJournal
									jv.description = String.Format("Kassejournal {0} (B{1})", JournalNo, entry.VoucherNo)
									' Set only when PostVat is on; for journal 12, voucher 7 the
									' reference reads CJ12B7.
									If setupInfo.PostVat Then jv.externalImportReference = String.Format("CJ{0}B{1}", JournalNo, entry.VoucherNo)
								Case VoucherOriginEnum.InvoiceJournal
									jv.description = String.Format("Fakturajournal {0} (B{1})", JournalNo, entry.VoucherNo)
									If setupInfo.PostVat Then jv.externalImportReference = String.Format("IJ{0}B{1}", JournalNo, entry.VoucherNo)
								Case VoucherOriginEnum.WebJournal
									jv.description = String.Format("Webjournal {0} (B{1})", JournalNo, entry.VoucherNo)
									If setupInfo.PostVat Then jv.externalImportReference = String.Format("WJ{0}B{1}", JournalNo, entry.VoucherNo)
							End Select
							jv.importedVoucherNo = entry.VoucherNo
							ar.Add(jv)
							voucherNo = entry.VoucherNo
						End If

						Dim jvl As New PowerOfficeGo.CashJournalVoucherLine
						jvl.accountCode = entry.Account
						If Not String.IsNullOrWhiteSpace(entry.KidCode) Then jvl.cid = entry.KidCode
						jvl.date = entry.VoucherDate
						If entry.Department > 0 Then jvl.departmentCode = entry.Department
						jvl.description = entry.Description
						If entry.Project > 0 Then jvl.projectCode = entry.Project
						' VAT code 0 on a sales account falls back to the entry's FreeVatCode when
						' present; other account types get code 0.
						If entry.VatCode = 0 Then
							If entry.AccountType = AccountTypeEnum.Sales Then
								If String.IsNullOrEmpty(entry.FreeVatCode) Then
									jvl.vatCode = 5				'Varesalg innafor avgiftsområdet, fritatt for avgift
								Else
									jvl.vatCode = entry.FreeVatCode
								End If
							Else
								jvl.vatCode = 0					'MVA-kode 0
							End If
						Else
							' Without an external code on the cached VAT record, the code is
							' chosen from its percentage: 15 gives 31, 10 gives 32, and 25 or any
							' value outside the two ranges gives 3, including values between them
							' such as 12.5.
							If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(entry.VatCode).ExternalVatCode) Then
								Dim percentage = Cache(Of Vat).GetID(entry.VatCode).Percentage
								If percentage >= 6 AndAlso percentage <= 12 Then
									jvl.vatCode = 32
								ElseIf percentage >= 13 AndAlso percentage <= 18 Then
									jvl.vatCode = 31
								Else
									jvl.vatCode = 3
								End If
							Else
								jvl.vatCode = Cache(Of Vat).GetID(entry.VatCode).ExternalVatCode
							End If
						End If

						' With a known currency the line carries the foreign amount and a rate
						' derived from it: BrtoAmount 1050 and CurrencyAmount 100 give rate 10.5.
						' Otherwise the gross amount is posted as is.
						Dim currencyInfo = GetCurrency(entry.Currency)
						If currencyInfo IsNot Nothing Then
							jvl.currencyCode = currencyInfo.ISO
							jvl.currencyRate = entry.BrtoAmount / entry.CurrencyAmount
							jvl.amount = entry.CurrencyAmount
						Else
							jvl.amount = entry.BrtoAmount
						End If

						' Customer lines are checked against the service for every entry. A
						' missing customer is created from entry.Customer, and if that is absent
						' the whole send stops before any posting.
						If entry.AccountType = AccountTypeEnum.Customer Then
							If Not bo.CustomerExists(entry.Account) Then
								If entry.Customer IsNot Nothing Then
									bo.CreateCustomer(entry.Customer)
								Else
									Throw New WarningException(String.Format("Kunde {0} mangler i PowerOffice Go. Den mangler også Galderel så vi får ikke opprettet den", entry.Account))
								End If
							End If

							' Only cash-paid invoices with a positive invoice number get a
							' matching reference.
							If entry.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
								If entry.InvoiceNo > 0 Then jvl.customMatchingReference = entry.InvoiceNo
							End If
						Else
							' Non-customer lines must use an account known to the service. A
							' locked account accepts only its own VAT code; an unlocked one
							' accepts only codes from the list above, or none.
							Dim glAccount As PowerOfficeGo.GeneralLedgerAccount
							If glAccounts.TryGetValue(entry.Account, glAccount) Then
								If glAccount.IsVatCodeLockedAfterPosting Then
									If glAccount.VatCode <> jvl.vatCode Then
										Throw New WarningException(String.Format("Konto {0} støtter ikke mvakoden {1}. Den er låst til {2}", entry.Account, jvl.vatCode, glAccount.VatCode))
									End If
								Else
									If jvl.vatCode IsNot Nothing AndAlso Not vatCodesOnAccountWithoutVatSetting.Contains(jvl.vatCode) Then
										Throw New WarningException(String.Format("Konto {0} støtter ikke mvakoden {1}. Gyldige koder er {2}", entry.Account, jvl.vatCode, Join(vatCodesOnAccountWithoutVatSetting.ToArray, ", ")))
									End If
								End If
							Else
								Throw New WarningException(String.Format("Konto {0} mangler i PowerOffice Go", entry.Account))
							End If
						End If

						If Not String.IsNullOrEmpty(jvl.departmentCode) AndAlso Not poDepartments.Contains(jvl.departmentCode) Then
							Throw New WarningException(String.Format("Avdeling {0} mangler i PowerOffice Go", jvl.departmentCode))
						End If

						' A missing project is created and its code added to the set, so each code
						' is attempted once per call. Any exception from CreateProject is ignored
						' and the line is still kept.
						If Not String.IsNullOrEmpty(jvl.projectCode) AndAlso Not poProjects.Contains(jvl.projectCode) Then
							Dim newProject As New Project() With {.ProjectNo = entry.Project}
							Try
								bo.CreateProject(newProject)
							Catch ex As Exception

							End Try

							poProjects.Add(jvl.projectCode)
						End If

						jv.lines.Add(jvl)
					End If
				Next

				' Posts in build order and collects the numbers returned. If the first post fails,
				' the original exception is rethrown unchanged. Otherwise every posted voucher is
				' reversed and a WarningException carries the first error plus either the reversal
				' errors or the count: a failure on the third of five vouchers reverses two and
				' reports 2.
				Dim voucherNumber As New List(Of String)

				Try
					For Each jv In ar
						voucherNumber.Add(bo.PostCashJournalVoucher(jv))
					Next
				Catch ex As Exception
					If voucherNumber.Count = 0 Then
						Throw
					Else
						' Reversal continues past individual failures so that as many posted
						' vouchers as possible are undone.
						Dim reverseError As New List(Of String)
						For Each vn In voucherNumber
							Try
								bo.ReverseOutgoingInvoiceVoucher(vn)
							Catch ex1 As Exception
								reverseError.Add(ex1.Message)
							End Try
						Next
						If reverseError.Count > 0 Then
							Throw New WarningException(String.Format("Opplasting av et bilag til PowerOffice feilet:{0}{1}{2}{3}Ikke alle bilag sendt fram til feilen ble reversert:{4}{5}", vbCrLf, ex.Message, vbCrLf, vbCrLf, vbCrLf, Join(reverseError.ToArray, vbCrLf)))
						Else
							Throw New WarningException(String.Format("Opplasting av et bilag til PowerOffice feilet:{0}{1}{2}{3}Alle bilag sendt fram til feilen ble reversert ({4} stk)", vbCrLf, ex.Message, vbCrLf, vbCrLf, voucherNumber.Count))
						End If
					End If
				End Try

			Case VoucherOriginEnum.InvoiceJournal

				' Builds one outgoing invoice per run of equal voucher numbers; the customer entry
				' fills the header and every other entry becomes a line.
				Dim ar As New List(Of PowerOfficeGo.OutgoingInvoiceVoucher)
				Dim voucherNo As Integer = -1
				Dim iv As PowerOfficeGo.OutgoingInvoiceVoucher = Nothing

				For Each entry In vouchers
					If entry.VatCode >= 0 AndAlso Math.Round(entry.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

						If entry.VoucherNo <> voucherNo Then
							iv = New PowerOfficeGo.OutgoingInvoiceVoucher
							iv.description = String.Format("Fakturajournal {0} (B{1})", JournalNo, entry.VoucherNo)
							If setupInfo.PostVat Then iv.externalImportReference = String.Format("IJ{0}B{1}", JournalNo, entry.VoucherNo)
							iv.importedVoucherNo = entry.VoucherNo
							' Now is only a default; a customer entry overwrites it with its own
							' voucher date.
							iv.voucherDate = Now
							ar.Add(iv)
							voucherNo = entry.VoucherNo
						End If

						If entry.AccountType = AccountTypeEnum.Customer Then
							If Not bo.CustomerExists(entry.Account) Then
								If entry.Customer IsNot Nothing Then
									bo.CreateCustomer(entry.Customer)
								Else
									Throw New WarningException(String.Format("Kunde {0} mangler i PowerOffice Go. Den mangler også Galderel så vi får ikke opprettet den", entry.Account))
								End If
							End If

							If Not String.IsNullOrWhiteSpace(entry.KidCode) Then iv.cid = entry.KidCode
							' The header currency defaults to NOK. With a known currency the rate
							' is the customer entry's BrtoAmount / CurrencyAmount, applied to all
							' lines of that invoice at posting.
							Dim currencyInfo = GetCurrency(entry.Currency)
							If currencyInfo IsNot Nothing Then
								iv.currencyCode = currencyInfo.ISO
								iv.currencyRate = entry.BrtoAmount / entry.CurrencyAmount
							Else
								iv.currencyCode = "NOK"
							End If
							If entry.DueDate IsNot Nothing Then iv.dueDate = entry.DueDate
							If entry.Department > 0 Then iv.departmentCode = entry.Department
							If entry.Project > 0 Then iv.projectCode = entry.Project
							' The voucher number serves as both invoice number and matching
							' reference.
							iv.invoiceNo = entry.VoucherNo
							iv.customMatchingReference = entry.VoucherNo
							iv.voucherDate = entry.VoucherDate

							iv.customerCode = entry.Account

						Else
							Dim ovl As New PowerOfficeGo.OutgoingInvoiceVoucherLine
							ovl.accountCode = entry.Account
							' Line amounts are stored negated and in the base currency. Conversion
							' happens only at posting, so the customer entry may come before or
							' after the other lines of its voucher.
							ovl.amount = -entry.BrtoAmount
							If entry.Department > 0 Then ovl.departmentCode = entry.Department
							ovl.description = entry.Description
							ovl.date = entry.VoucherDate
							If entry.Project > 0 Then ovl.projectCode = entry.Project
							If entry.VatCode = 0 Then
								If entry.AccountType = AccountTypeEnum.Sales Then
									If String.IsNullOrEmpty(entry.FreeVatCode) Then
										ovl.vatCode = 5				'Varesalg innafor avgiftsområdet, fritatt for avgift
									Else
										ovl.vatCode = entry.FreeVatCode
									End If
								Else
									ovl.vatCode = 0					'MVA-kode 0
								End If
							Else
								If String.IsNullOrWhiteSpace(Cache(Of Vat).GetID(entry.VatCode).ExternalVatCode) Then
									Dim percentage = Cache(Of Vat).GetID(entry.VatCode).Percentage
									If percentage >= 6 AndAlso percentage <= 12 Then
										ovl.vatCode = 32
									ElseIf percentage >= 13 AndAlso percentage <= 18 Then
										ovl.vatCode = 31
									Else
										ovl.vatCode = 3
									End If
								Else
									ovl.vatCode = Cache(Of Vat).GetID(entry.VatCode).ExternalVatCode
								End If
							End If

							Dim glAccount As PowerOfficeGo.GeneralLedgerAccount
							If glAccounts.TryGetValue(entry.Account, glAccount) Then
								If glAccount.IsVatCodeLockedAfterPosting Then
									If glAccount.VatCode <> ovl.vatCode Then
										Throw New WarningException(String.Format("Konto {0} støtter ikke mvakoden {1}. Den er låst til {2}", entry.Account, ovl.vatCode, glAccount.VatCode))
									End If
								Else
									If ovl.vatCode IsNot Nothing AndAlso Not vatCodesOnAccountWithoutVatSetting.Contains(ovl.vatCode) Then
										Throw New WarningException(String.Format("Konto {0} støtter ikke mvakoden {1}. Gyldige koder er {2}", entry.Account, ovl.vatCode, Join(vatCodesOnAccountWithoutVatSetting.ToArray, ", ")))
									End If
								End If
							Else
								Throw New WarningException(String.Format("Konto {0} mangler i PowerOffice Go", entry.Account))
							End If
							If Not String.IsNullOrEmpty(ovl.departmentCode) AndAlso Not poDepartments.Contains(ovl.departmentCode) Then
								Throw New WarningException(String.Format("Avdeling {0} mangler i PowerOffice Go", ovl.departmentCode))
							End If
							' Unlike the cash branch, a missing project here stops the send
							' instead of being created.
							If Not String.IsNullOrEmpty(ovl.projectCode) AndAlso Not poProjects.Contains(ovl.projectCode) Then
								Throw New WarningException(String.Format("Prosjekt {0} mangler i PowerOffice Go", ovl.projectCode))
							End If

							iv.lines.Add(ovl)
						End If

					End If
				Next

				Dim invoiceNumber As New List(Of String)

				Try
					For Each ov In ar
						' Converts each line in place to the invoice currency: a stored -1050 with
						' rate 10.5 becomes -100.
						If ov.currencyRate.HasValue Then
							For Each ovl In ov.lines
								ovl.amount = ovl.amount / ov.currencyRate
							Next
						End If

						' A voucher without a customer entry keeps customerCode 0 and is posted as
						' a manual journal voucher instead of an outgoing invoice.
						If ov.customerCode = 0 Then
							invoiceNumber.Add(bo.PostManualJournalVoucher(ov))
						Else
							invoiceNumber.Add(bo.PostOutgoingInvoiceVoucher(ov))
						End If
					Next
				Catch ex As Exception
					' Same rollback as the cash branch: rethrow when nothing was posted, otherwise
					' reverse every returned number and report.
					If invoiceNumber.Count = 0 Then
						Throw
					Else
						Dim reverseError As New List(Of String)
						For Each vn In invoiceNumber
							Try
								bo.ReverseOutgoingInvoiceVoucher(vn)
							Catch ex1 As Exception
								reverseError.Add(ex1.Message)
							End Try
						Next
						If reverseError.Count > 0 Then
							Throw New WarningException(String.Format("Opplasting av et fakturabilag til PowerOffice feilet:{0}{1}{2}{3}Ikke alle bilag sendt fram til feilen ble reversert:{4}{5}", vbCrLf, ex.Message, vbCrLf, vbCrLf, vbCrLf, Join(reverseError.ToArray, vbCrLf)))
						Else
							Throw New WarningException(String.Format("Opplasting av et fakturabilag til PowerOffice feilet:{0}{1}{2}{3}Alle bilag sendt fram til feilen ble reversert ({4} stk)", vbCrLf, ex.Message, vbCrLf, vbCrLf, invoiceNumber.Count))
						End If
					End If
				End Try

		End Select

		Return Nothing

	End Function

	''' <summary>
	''' Sends every entry, without the amount and VAT filter of SendToPowerOfficeGoApi, as one
	''' bundle together with its master data, each item added once. A failed post is turned into a
	''' WarningException built from the service's error response.
	''' </summary>
	Private Shared Function SendToAltalioApi(ByVal FileName As String, ByVal vouchers As List(Of Voucher), ByVal JournalNo As Integer) As String

		' Refreshed first, ahead of the GetCurrency lookups that fill the currency master data.
		RefreshCurrencies()

		Dim licenceBO As New no.galderel.galderellicence.GaldeRelLicence
		Dim serviceInfo As no.galderel.galderellicence.AccountingServerInfo
		Try
			' Any failure reaching the licence service is replaced by a generic connection
			' warning, and the original exception is not kept.
			serviceInfo = licenceBO.GetAccoutingServerInfo("LICENCE_SERVICE_KEY")
		Catch ex As Exception
			Throw New WarningException("Tilkoblingsfeil")
		End Try

		Dim base64Key As String
		' The API key is the Base64 text of a SHA-256 hash over the UTF-8 bytes of the licence
		' number wrapped in fixed text. It is therefore always 44 characters and changes only with
		' the licence number.
		Using sha As SHA256 = SHA256.Create()
			base64Key = Convert.ToBase64String(sha.ComputeHash(Text.Encoding.UTF8.GetBytes("KEY_PREFIX_PLACEHOLDER" & Setup.SharedLicenceNo & "KEY_SUFFIX_PLACEHOLDER")))
		End Using

		Dim apiClient As New AltalioApi(serviceInfo.AltalioBaseUrl, Setup.SharedLicenceNo, base64Key)

		Dim vouchersApi As New AltalioApi.Bundle
		vouchersApi.JournalNo = JournalNo
		' The origin comes from the first entry and stays unset for an empty list, in which case
		' an empty bundle is still posted.
		If vouchers.Count > 0 Then vouchersApi.VoucherOrigin = vouchers(0).VoucherOrigin
		For Each entry In vouchers
			' Customers with an ID above zero are added once per customer number. The Contains
			' check uses an object holding only CustomerNo, so de-duplication depends on how
			' AltalioApi.Customer compares.
			If entry.Customer IsNot Nothing AndAlso entry.Customer.ID > 0 Then
				Dim customerApi As New AltalioApi.Customer
				customerApi.CustomerNo = entry.Customer.CustomerNo
				If Not vouchersApi.Customers.Contains(customerApi) Then
					customerApi.CompanyNo = entry.Customer.CompanyNo
					customerApi.Contact = entry.Customer.Contact
					customerApi.CountryCode = entry.Customer.MailingCountry.Alpha2
					customerApi.Email = entry.Customer.Email
					customerApi.Email2 = entry.Customer.Email2
					customerApi.InvoiceEmail = entry.Customer.InvoiceEmail
					customerApi.MailingAddress = entry.Customer.MailingAddress
					customerApi.MailingAddress2 = entry.Customer.MailingAddress2
					customerApi.MailingCity = entry.Customer.MailingCity
					customerApi.MailingZip = entry.Customer.MailingZip
					customerApi.Name = entry.Customer.Name
					customerApi.PaymentTermDays = entry.Customer.PaymentTerm.Days
					customerApi.PaymentTermMonths = entry.Customer.PaymentTerm.Months
					customerApi.Phone = entry.Customer.Telephone
					customerApi.Phone2 = entry.Customer.Phone
					customerApi.ReminderEmail = entry.Customer.ReminderEmail
					customerApi.Telefax = entry.Customer.Telefax
					customerApi.VisitingAddress = entry.Customer.VisitingAddress
					customerApi.VisitingCity = entry.Customer.VisitingCity
					customerApi.VisitingZip = entry.Customer.VisitingZip
					vouchersApi.Customers.Add(customerApi)
				End If
			End If
			If entry.Project > 0 Then
				Dim projectApi As New AltalioApi.Project
				projectApi.ProjectNo = entry.Project
				If Not vouchersApi.Projects.Contains(projectApi) Then
					Dim projectBO As New Project
					projectBO.ProjectNo = projectApi.ProjectNo
					' Projects, departments and objects are added only when the lookup by number
					' yields an ID above zero. Unknown numbers are left out of the master data but
					' stay on the voucher.
					If projectBO.ID > 0 Then
						projectApi.Name = projectBO.Name
						projectApi.Description = projectBO.Description
						projectApi.StartDate = projectBO.StartDate
						projectApi.StopDate = projectBO.StopDate
						vouchersApi.Projects.Add(projectApi)
					End If
				End If
			End If
			If entry.Department > 0 Then
				Dim departmentApi As New AltalioApi.Department
				departmentApi.DepartmentNo = entry.Department
				If Not vouchersApi.Departments.Contains(departmentApi) Then
					Dim departmentBO As New Department
					departmentBO.DepartmentNo = departmentApi.DepartmentNo
					If departmentBO.ID > 0 Then
						departmentApi.Name = departmentBO.Name
						vouchersApi.Departments.Add(departmentApi)
					End If
				End If
			End If
			If entry.AcObject > 0 Then
				Dim acObjectApi As New AltalioApi.AcObject
				acObjectApi.AcObjectNo = entry.AcObject
				If Not vouchersApi.AcObjects.Contains(acObjectApi) Then
					Dim acObjectBO As New AcObject
					acObjectBO.AcObjectNo = acObjectApi.AcObjectNo
					If acObjectBO.ID > 0 Then
						acObjectApi.Name = acObjectBO.Name
						vouchersApi.AcObjects.Add(acObjectApi)
					End If
				End If
			End If
			If Not String.IsNullOrWhiteSpace(entry.Currency) Then
				Dim currencyApi As New AltalioApi.Currency
				currencyApi.ISO = entry.Currency
				If Not vouchersApi.Currencies.Contains(currencyApi) Then
					' A currency unknown to GetCurrency is left out of the master data, while the
					' voucher keeps its ISO code.
					Dim currencyBO As Currency = GetCurrency(entry.Currency)
					If currencyBO IsNot Nothing Then
						currencyApi.AccountingCurrencyCode = currencyBO.AccountingCurrencyCode
						currencyApi.ExchangeRate = currencyBO.ExchangeRate
						currencyApi.ExchangeUnit = currencyBO.ExchangeUnit
						currencyApi.Name = currencyBO.Name
						vouchersApi.Currencies.Add(currencyApi)
					End If
				End If
			End If

			Dim voucherApi As New AltalioApi.Voucher
			voucherApi.Account = entry.Account
			voucherApi.AccountType = entry.AccountType
			voucherApi.AcObject = entry.AcObject
			voucherApi.Amount = entry.Amount
			voucherApi.BrtoAmount = entry.BrtoAmount
			voucherApi.CurrencyAmount = entry.CurrencyAmount
			voucherApi.CurrencyISO = entry.Currency
			voucherApi.Department = entry.Department
			voucherApi.Description = entry.Description
			voucherApi.DueDate = entry.DueDate
			' ExternalVatCode comes from FreeVatCode for code 0 and from the cached VAT record for
			' positive codes, and stays unset for negative codes.
			If entry.VatCode = 0 Then
				voucherApi.ExternalVatCode = entry.FreeVatCode
			ElseIf entry.VatCode > 0 Then
				voucherApi.ExternalVatCode = Cache(Of Vat).GetID(entry.VatCode).ExternalVatCode
			End If
			voucherApi.InvoiceNo = entry.InvoiceNo
			voucherApi.KidCode = entry.KidCode
			voucherApi.Project = entry.Project
			voucherApi.VatAmount = entry.VatAmount
			voucherApi.VatCode = entry.VatCode
			voucherApi.VatPercentage = entry.VatPercentage
			voucherApi.VoucherDate = entry.VoucherDate
			voucherApi.VoucherNo = entry.VoucherNo
			voucherApi.VoucherType = entry.VoucherType
			vouchersApi.Vouchers.Add(voucherApi)
		Next
		' The error text is chosen in order of preference. userMessage comes first, with moreInfo
		' passed as the exception's help link, then developerMessage, then a nonzero errorCode,
		' and otherwise an unknown-cause message.
		If apiClient.PostVouchers(vouchersApi, serviceInfo.AltalioEndpoint) = False Then
			If apiClient.LastErrorResponse Is Nothing Then
				Throw New WarningException("Kunne ikke sende bilag av ukjent årsak")
			Else
				If String.IsNullOrWhiteSpace(apiClient.LastErrorResponse.userMessage) Then
					If String.IsNullOrWhiteSpace(apiClient.LastErrorResponse.developerMessage) Then
						If apiClient.LastErrorResponse.errorCode = 0 Then
							Throw New WarningException("Kunne ikke sende bilag av ukjent årsak")
						Else
							Throw New WarningException("Kunne ikke sende bilag. Feilkode: " & apiClient.LastErrorResponse.errorCode)
						End If
					Else
						Throw New WarningException("Kunne ikke sende bilag: " & apiClient.LastErrorResponse.developerMessage)
					End If
				Else
					Throw New WarningException("Kunne ikke sende bilag: " & apiClient.LastErrorResponse.userMessage, apiClient.LastErrorResponse.moreInfo)
				End If
			End If
		End If

		Return Nothing

	End Function

End Class
