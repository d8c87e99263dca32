' Converts a point-of-sale voucher list into bookkeeping postings for one of two targets: a
' voucher web service that takes a VUXML message, or a BusinessNXT connection. Both senders walk
' the same list of Voucher lines and skip negative-VAT and zero-amount lines. SendToWS_Voucher
' reads its settings from a pipe-separated url string and groups consecutive lines with the same
' voucher number into one voucher with attachments. SendToBusinessNXT turns each line into its own
' posting, creates missing customers first, and writes any returned rejection text to a file. Two
' shared helpers quote text fields for delimited output.
Imports System.IO
Imports System.ComponentModel
Imports PELLANOR.no.galderel.webservices
Imports DRANEVEX.ElectronicVouchers.WS_Voucher
Imports System.Text
Imports System.Web
Imports RestSharp
Imports Newtonsoft.Json
Imports C1.C1Excel
Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Quotes a value for a delimited line only when it needs it. If the value holds the separator
    ''' or a quote, it is wrapped in quotes and inner quotes are doubled, so a;"b with separator ;
    ''' becomes "a;""b". A Nothing value gives an empty string; other values are returned as they
    ''' are.
    ''' </summary>
    Private Shared Function QuoteField(value As String, separator As Char) As String
        If value Is Nothing Then
            Return String.Empty
        ElseIf value.Contains(separator) OrElse value.Contains(ControlChars.Quote) Then
            Return ControlChars.Quote & value.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote) & ControlChars.Quote
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Quoting variant with different rules: blank or whitespace-only input gives a pair of quote
    ''' characters, not an empty string. Values with a space or quote are wrapped in quotes, and
    ''' inner quotes are escaped with a backslash instead of being doubled, so say "hi" becomes "say
    ''' \"hi\"".
    ''' </summary>
    Private Shared Function QuoteFieldSie(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return Chr(34) & Chr(34) 'Setter alltid inn Empty tekst ved falsk semikolon
        ElseIf value.Contains(" ") OrElse value.Contains("""") Then
            'Escape quotes in existing fields
            Return """" & value.Replace("""", "\""") & """"
        Else
            Return value
        End If
    End Function


    ''' <summary>
    ''' Builds one VUXML message from every line and posts it in a single call. The url argument
    ''' carries up to four pipe-separated parts: service address, default dimensions, listed
    ''' accounts and session options. The method returns Nothing both on success and on an empty
    ''' list; a failed post raises a WarningException. The lines must arrive ordered so that lines
    ''' with the same VoucherNo are adjacent, because grouping only looks at the previous line. The
    ''' attachments dictionary is keyed by voucher number.
    ''' </summary>
    Private Shared Function SendToWS_Voucher(vouchers As List(Of Voucher), journalNo As Integer, url As String, userName As String, password As String, attachments As Dictionary(Of Integer, List(Of PELLANOR.no.galderel.webservices.EmailAttachment))) As String

        'Siste vouchertype
        Dim vtGeneral As Integer
        Dim vtInvoice As Integer
        Dim vtCreditNote As Integer
        ' Five fallback dimension values from url part 1. Index 0 fills dimension2, 1 fills
        ' dimension3, 2 fills dimension4, 3 fills dimension5 and 4 fills dimension6. A value of 0
        ' means no fallback.
        Dim dimensions(4) As Integer
        ' Exact account numbers from url part 2 (values 10 and up); transactions on these accounts
        ' get no dimensions.
        Dim kontoerSomKreves As New HashSet(Of Integer)
        ' Values below 10 from url part 2. They are compared with PELLANOR.Tools.GetNoOfDigits of each
        ' account, and a match also suppresses dimensions.
        Dim kontoerAlternativKreves As New HashSet(Of Integer)

        ' Account posted for every customer line instead of the line's own account; the
        ' customerGlAccount session option can override it.
        Dim kontoNårFeltErNull As Integer = 1500

        ' When set by useGalderelVoucherNo, the local voucher number is also sent as voucherNo;
        ' externalId gets it in every case.
        Dim eksporterGalderelNrTilVoucherNumber As Boolean = False


        'Hvis ingen bilag, print ikke
        If vouchers.Count = 0 Then Return Nothing

        Dim setup As New Setup

        ' A setup value that is empty or not an integer parses to 0, which the next lines replace
        ' with 6, 2 or 4. For example, an empty VoucherTypeInvoice gives 2.
        Integer.TryParse(setup.VoucherTypeGeneral, vtGeneral)
        Integer.TryParse(setup.VoucherTypeInvoice, vtInvoice)
        Integer.TryParse(setup.VoucherTypeCreditNote, vtCreditNote)

        If vtGeneral = 0 Then vtGeneral = 6
        If vtInvoice = 0 Then vtInvoice = 2
        If vtCreditNote = 0 Then vtCreditNote = 4


        ' Example: "svc|10,20|2400,4|allowDifference,company=3" gives address "svc", dimension2
        ' default 10, dimension3 default 20, account 2400 plus digit-count 4 listed, and two
        ' session options. Missing parts leave their defaults.
        Dim urlParts As String() = url.Split("|"c)
        url = urlParts(0)

        'Part 1 er dimensjoner till arbeidsregnskap
        If urlParts.Length > 1 Then
            Dim dimsString As String() = urlParts(1).Split(","c)

            ' Only the first five comma entries are read. Entries that are not integers leave
            ' their slot at 0, so "5,,7" sets slots 0 and 2.
            For i = 0 To 4
                If dimsString.Length > i Then
                    Dim dimension As Integer
                    If Integer.TryParse(dimsString(i), dimension) Then dimensions(i) = dimension
                End If
            Next
        End If

        'Part to church and business account to be used on tranactions
        If urlParts.Length > 2 Then
            Dim kidsString As String() = urlParts(2).Split(","c)
            For Each k In kidsString
                Dim kid As Integer
                If Integer.TryParse(k, kid) Then
                    ' Numbers below 10 go to the digit-count set; all others are treated as whole
                    ' account numbers.
                    If kid < 10 Then
                        kontoerAlternativKreves.Add(kid)
                    Else
                        kontoerSomKreves.Add(kid)
                    End If
                End If
            Next
        End If

        Dim wsV As New WS_Voucher(url, userName, password)


        'VUX-melding
        Dim vux As New VUXML

        ' Company and division are kept as strings because they are copied onto every voucher
        ' header; they default to "1" and "0" unless session options replace them.
        Dim customerCompany As String = "1"
        Dim cusomerDivision As String = "0"

        vux.vouchers = New VUXMLVouchers
        'Part 4 is paramaters for the complete session - in this implentation
        If urlParts.Length > 3 Then
            Dim sessionParams As String() = urlParts(3).Split(","c)
            ' Each option is either name or name=value. Empty entries are skipped. Names are
            ' matched case-sensitively, except company and division, which also accept a capital
            ' first letter. Unknown names are ignored.
            For Each parameter In sessionParams
                If Not String.IsNullOrWhiteSpace(parameter) Then
                    Dim splitParam As String() = parameter.Split("="c)

                    Select Case splitParam(0)
                        Case "allowDifference"
                            ' Boolean options follow one pattern: a bare name switches the option
                            ' on, name=true or name=false sets it, and an unparsable value leaves
                            ' the option untouched. Each value is set together with its matching
                            ' Specified flag.
                            If splitParam.Length > 1 Then
                                Dim allowDifference As Boolean
                                If Boolean.TryParse(splitParam(1), allowDifference) Then
                                    vux.vouchers.allowDifference = allowDifference
                                    vux.vouchers.allowDifferenceSpecified = True
                                End If
                            Else
                                vux.vouchers.allowDifference = True
                                vux.vouchers.allowDifferenceSpecified = True
                            End If
                        Case "allowIllegalAccount"
                            If splitParam.Length > 1 Then
                                Dim allowIllegalAccount As Boolean
                                If Boolean.TryParse(splitParam(1), allowIllegalAccount) Then
                                    vux.vouchers.allowIllegalAccount = allowIllegalAccount
                                    vux.vouchers.allowIllegalAccountSpecified = True
                                End If
                            Else
                                vux.vouchers.allowIllegalAccount = True
                                vux.vouchers.allowIllegalAccountSpecified = True
                            End If
                        Case "checkCsNo"
                            If splitParam.Length > 1 Then
                                Dim checkCsNo As Boolean
                                If Boolean.TryParse(splitParam(1), checkCsNo) Then
                                    vux.vouchers.checkCsNo = checkCsNo
                                    vux.vouchers.checkCsNoSpecified = True
                                End If
                            Else
                                vux.vouchers.checkCsNo = True
                                vux.vouchers.checkCsNoSpecified = True
                            End If
                        Case "checkVoucherNo"
                            If splitParam.Length > 1 Then
                                Dim checkVoucherNo As Boolean
                                If Boolean.TryParse(splitParam(1), checkVoucherNo) Then
                                    vux.vouchers.checkVoucherNo = checkVoucherNo
                                    vux.vouchers.checkVoucherNoSpecified = True
                                End If
                            Else
                                vux.vouchers.checkVoucherNo = True
                                vux.vouchers.checkVoucherNoSpecified = True
                            End If

                        Case "checkExternalId"
                            If splitParam.Length > 1 Then
                                Dim checkExternalId As Boolean
                                If Boolean.TryParse(splitParam(1), checkExternalId) Then
                                    vux.vouchers.checkExternalId = checkExternalId
                                    vux.vouchers.checkExternalIdSpecified = True
                                End If
                            Else
                                vux.vouchers.checkExternalId = True
                                vux.vouchers.checkExternalIdSpecified = True
                            End If
                        ' Passed through as raw text with no validation.
                        Case "errorAccount"
                            If splitParam.Length > 1 Then
                                vux.vouchers.errorAccount = splitParam(1)
                            End If
                        Case "errorVoucherType"
                            If splitParam.Length > 1 Then
                                Dim errorVoucherType As Integer
                                If Integer.TryParse(splitParam(1), errorVoucherType) Then
                                    vux.vouchers.errorVoucherType = errorVoucherType
                                    vux.vouchers.accumulateEqualVouchersSpecified = True
                                End If
                            End If

                        Case "accumulateEqualVouchers"
                            If splitParam.Length > 1 Then
                                Dim accumulateEqualVouchers As Boolean
                                If Boolean.TryParse(splitParam(1), accumulateEqualVouchers) Then
                                    vux.vouchers.accumulateEqualVouchers = accumulateEqualVouchers
                                    vux.vouchers.accumulateEqualVouchersSpecified = True
                                End If
                            Else
                                vux.vouchers.accumulateEqualVouchers = True
                                vux.vouchers.accumulateEqualVouchersSpecified = True
                            End If

                        Case "approveVoucer"
                            If splitParam.Length > 1 Then
                                Dim approveVoucher As Boolean
                                If Boolean.TryParse(splitParam(1), approveVoucher) Then
                                    vux.vouchers.approveVoucher = approveVoucher
                                    vux.vouchers.approveVoucherSpecified = True
                                End If
                            Else
                                vux.vouchers.approveVoucher = True
                                vux.vouchers.approveVoucherSpecified = True
                            End If

                        Case "approveVoucher"
                            If splitParam.Length > 1 Then
                                Dim approveVoucher As Boolean
                                If Boolean.TryParse(splitParam(1), approveVoucher) Then
                                    vux.vouchers.approveVoucher = approveVoucher
                                    vux.vouchers.approveVoucherSpecified = True
                                End If
                            Else
                                vux.vouchers.approveVoucher = True
                                vux.vouchers.approveVoucherSpecified = True
                            End If
                        Case "updateVoucher"
                            If splitParam.Length > 1 Then
                                Dim updateVoucher As Boolean
                                If Boolean.TryParse(splitParam(1), updateVoucher) Then
                                    vux.vouchers.updateVoucher = updateVoucher
                                    vux.vouchers.updateVoucherSpecified = True
                                End If
                            Else
                                vux.vouchers.updateVoucher = True
                                vux.vouchers.updateVoucherSpecified = True
                            End If
                        ' Only integers of 0 or more are accepted; negative or non-numeric values
                        ' keep the previous company. The division and customerGlAccount options
                        ' below use the same rule.
                        Case "company", "Company"
                            If splitParam.Length > 1 Then
                                Dim iValue As Integer
                                If Integer.TryParse(splitParam(1), iValue) Then
                                    If iValue >= 0 Then customerCompany = iValue
                                End If
                            End If
                        Case "division", "Division"
                            If splitParam.Length > 1 Then
                                Dim iValue As Integer
                                If Integer.TryParse(splitParam(1), iValue) Then
                                    If iValue >= 0 Then cusomerDivision = iValue.ToString
                                End If
                            End If
                        Case "customerGlAccount"
                            If splitParam.Length > 1 Then
                                Dim iValue As Integer
                                If Integer.TryParse(splitParam(1), iValue) Then
                                    If iValue >= 0 Then kontoNårFeltErNull = iValue
                                End If
                            End If
                        ' Bare useGalderelVoucherNo turns this on; the value form accepts true or
                        ' false.
                        Case "useGalderelVoucherNo"
                            If splitParam.Length > 1 Then
                                Dim bValue As Boolean
                                If Boolean.TryParse(splitParam(1), bValue) Then
                                    eksporterGalderelNrTilVoucherNumber = bValue
                                End If
                            Else
                                eksporterGalderelNrTilVoucherNumber = True
                            End If
                    End Select
                End If
            Next
        End If

        Dim vuxVouchers As New List(Of VUXMLVouchersVoucher)
        ' The first voucher header is always filled from vouchers(0), even if that line is later
        ' skipped as a zero or negative-VAT line. Later headers come from the first kept line of
        ' each new voucher number.
        Dim vuxVoucher As New VUXMLVouchersVoucher With {.accountant = userName, .responsible = userName}

        vuxVoucher.company = customerCompany
        vuxVoucher.division = cusomerDivision

        'Vedlegg
        If attachments.ContainsKey(vouchers(0).VoucherNo) Then
            Dim lVedlegg As New List(Of VUXMLVouchersVoucherAttachment)
            For Each attachment In attachments(vouchers(0).VoucherNo)
                Dim vedlegg As New VUXMLVouchersVoucherAttachment
                vedlegg.fileName = attachment.Name
                vedlegg.description = attachment.Name
                vedlegg.fileContent = attachment.Data
                vedlegg.fileType = "pdf"
                vedlegg.mimeCode = "application/pdf"
                lVedlegg.Add(vedlegg)
            Next
            vuxVoucher.attachments = lVedlegg.ToArray
        End If


        If eksporterGalderelNrTilVoucherNumber Then vuxVoucher.voucherNo = vouchers(0).VoucherNo
        vuxVoucher.externalId = vouchers(0).VoucherNo
        vuxVoucher.voucherDate = vouchers(0).VoucherDate
        ' Period is the calendar month of the voucher date, 1 to 12.
        vuxVoucher.period = vouchers(0).VoucherDate.Month

        'Sette bilagstype
        If vouchers(0).AccountType = AccountTypeEnum.Customer AndAlso vouchers(0).VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
            If vouchers(0).Amount < 0 Then
                vuxVoucher.voucherType = vtCreditNote
            Else
                vuxVoucher.voucherType = vtInvoice
            End If
        Else
            vuxVoucher.voucherType = vtGeneral
        End If


        Dim lTransactions As New List(Of VUXMLVouchersVoucherTransaction)

        ' Tracks which voucher number the transactions in lTransactions belong to, so a change in
        ' number marks a voucher boundary.
        Dim currentVoucherNumber As Integer = vouchers(0).VoucherNo



        For Each v In vouchers

            'I tilfelle det ligger inn nullpostering grunnet feil i systemet
            If v.VatCode >= 0 AndAlso Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                ' A new number closes the current voucher and starts a fresh header with the same
                ' attachment, number, date and type rules as the first one. If a number reappears
                ' later after a different one, it becomes a second, separate voucher.
                If v.VoucherNo <> currentVoucherNumber Then

                    vuxVoucher.transaction = lTransactions.ToArray

                    vuxVouchers.Add(vuxVoucher)

                    vuxVoucher = New VUXMLVouchersVoucher With {.accountant = userName, .responsible = userName, .company = customerCompany, .division = cusomerDivision}

                    'Vedlegg
                    If attachments.ContainsKey(v.VoucherNo) Then
                        Dim lVedlegg As New List(Of VUXMLVouchersVoucherAttachment)
                        For Each attachment In attachments(v.VoucherNo)
                            Dim vedlegg As New VUXMLVouchersVoucherAttachment
                            vedlegg.fileName = attachment.Name
                            vedlegg.description = attachment.Name
                            vedlegg.fileContent = attachment.Data
                            vedlegg.fileType = "pdf"
                            vedlegg.mimeCode = "application/pdf"
                            lVedlegg.Add(vedlegg)
                        Next
                        vuxVoucher.attachments = lVedlegg.ToArray
                    End If

                    If eksporterGalderelNrTilVoucherNumber Then vuxVoucher.voucherNo = v.VoucherNo
                    vuxVoucher.externalId = v.VoucherNo
                    vuxVoucher.voucherDate = v.VoucherDate
                    vuxVoucher.period = v.VoucherDate.Month

                    'Sette bilagstype
                    If v.AccountType = AccountTypeEnum.Customer AndAlso v.VoucherOrigin = VoucherOriginEnum.InvoiceJournal Then
                        If v.Amount < 0 Then
                            vuxVoucher.voucherType = vtCreditNote
                        Else
                            vuxVoucher.voucherType = vtInvoice
                        End If
                    Else
                        vuxVoucher.voucherType = vtGeneral
                    End If
                    lTransactions = New List(Of VUXMLVouchersVoucherTransaction)

                    currentVoucherNumber = v.VoucherNo

                End If

                Dim vuxTransaction As New VUXMLVouchersVoucherTransaction

                ' ItemsElementName and Items are paired by index, so every Add to itemsList must
                ' be matched by exactly one Add to itemValues in the same order. The account is
                ' always the first pair.
                Dim itemsList As New List(Of ItemsChoiceType)
                Dim itemValues As New List(Of String)
                'Account
                itemsList.Add(ItemsChoiceType.account)
                ' Customer lines post to the shared customer account; the customer's own identity
                ' travels in invoice.csID further down.
                If v.AccountType = AccountTypeEnum.Customer Then
                    itemValues.Add(kontoNårFeltErNull)
                Else
                    itemValues.Add(v.Account)
                End If
                ' AndAlso binds tighter than OrElse. Dimensions are added when no accounts are
                ' listed at all, or when the account is neither listed exactly nor matched by its
                ' digit count. With part 2 "2400,4", account 2400 gets no dimensions.
                If kontoerAlternativKreves.Count = 0 AndAlso kontoerSomKreves.Count = 0 OrElse Not kontoerSomKreves.Contains(v.Account) AndAlso Not kontoerAlternativKreves.Contains(PELLANOR.Tools.GetNoOfDigits(v.Account)) Then

                    ' The line's own department wins, and the url default is used only when the
                    ' line has none. Project and object below work the same way with dimensions(1)
                    ' and dimensions(4).
                    If v.Department > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension2)
                        itemValues.Add(v.Department)
                    ElseIf dimensions(0) > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension2)
                        itemValues.Add(dimensions(0))
                    End If

                    If v.Project > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension3)
                        itemValues.Add(v.Project)
                    ElseIf dimensions(1) > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension3)
                        itemValues.Add(dimensions(1))
                    End If

                    ' dimension4 and dimension5 come only from the url defaults; lines carry no
                    ' value for them.
                    If dimensions(2) > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension4)
                        itemValues.Add(dimensions(2))
                    End If

                    If dimensions(3) > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension5)
                        itemValues.Add(dimensions(3))
                    End If
                    'Object 
                    If v.AcObject > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension6)
                        itemValues.Add(v.AcObject)
                    ElseIf dimensions(4) > 0 Then
                        itemsList.Add(ItemsChoiceType.dimension6)
                        itemValues.Add(dimensions(4))
                    End If
                End If
                vuxTransaction.ItemsElementName = itemsList.ToArray
                vuxTransaction.Items = itemValues.ToArray
                vuxTransaction.voucherText = v.Description
                ' baseAmount takes the gross amount, BrtoAmount, not Amount, which is used only
                ' for filtering and voucher type.
                vuxTransaction.baseAmount = v.BrtoAmount

                ' VatCode 0 sends the line's free-text code. A positive code is looked up in the
                ' Vat cache and its external code is sent. Negative codes never reach this point
                ' because of the filter above.
                If v.VatCode = 0 Then
                    vuxTransaction.taxCode = v.FreeVatCode
                ElseIf v.VatCode > 0 Then
                    vuxTransaction.taxCode = PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode
                End If

                'Kan det være flere invoicer på samme bilag?
                If v.InvoiceNo > 0 Then
                    If vuxTransaction.invoice Is Nothing Then vuxTransaction.invoice = New VUXMLVouchersVoucherTransactionInvoice
                    vuxTransaction.invoice.invoiceNo = v.InvoiceNo
                End If

                If Not String.IsNullOrWhiteSpace(v.KidCode) Then
                    If vuxTransaction.invoice Is Nothing Then vuxTransaction.invoice = New VUXMLVouchersVoucherTransactionInvoice
                    vuxTransaction.invoice.KID = v.KidCode
                End If

                If v.DueDate.HasValue Then
                    If vuxTransaction.invoice Is Nothing Then vuxTransaction.invoice = New VUXMLVouchersVoucherTransactionInvoice
                    vuxTransaction.invoice.dueDate = v.DueDate.Value
                    ' Invoice date is set only when a due date exists, and it reuses the voucher
                    ' date.
                    vuxTransaction.invoice.invoiceDate = v.VoucherDate 'Teknisk avgivelse, disse burde kanskje vært populert tidligere
                End If

                If Not vuxTransaction.invoice Is Nothing Then
                    ' Without an explicit invoice number, the voucher number is used. The customer
                    ' number becomes csID when a customer is attached; otherwise the line's
                    ' account is used.
                    If String.IsNullOrWhiteSpace(vuxTransaction.invoice.invoiceNo) Then vuxTransaction.invoice.invoiceNo = v.VoucherNo
                    If Not v.Customer Is Nothing Then
                        vuxTransaction.invoice.csID = v.Customer.CustomerNo
                    Else
                        vuxTransaction.invoice.csID = v.Account
                    End If

                End If

                lTransactions.Add(vuxTransaction)

            End If

        Next
        ' Flushes the last open voucher, which the loop never closes because no later number
        ' follows it.
        vuxVoucher.transaction = lTransactions.ToArray
        vuxVouchers.Add(vuxVoucher)
        vux.vouchers.voucher = vuxVouchers.ToArray

        ' Every voucher goes in one post. On failure the service's last error text is added to the
        ' exception message when there is one.
        If Not wsV.PostVouchers(vux) Then
            If String.IsNullOrWhiteSpace(wsV.LastErrorMessage) Then
                Throw New WarningException("Kunne ikke sende bilag av ukjent årsak")
            Else
                Throw New WarningException("Kunne ikke sende bilag: " & wsV.LastErrorMessage)
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Posts each kept line as its own BusinessNXT voucher, all in one batch named after the
    ''' journal type and number. Returns the path of a written rejection file, or Nothing when
    ''' nothing was rejected, nothing was kept or the origin has no batch name. Customers missing
    ''' from the target company are created before their lines are mapped.
    ''' </summary>
    Private Shared Function SendToBusinessNXT(filename As String, vouchers As List(Of Voucher), journalNo As Integer, companyId As Long) As String

        Dim returnfilename As String

        ' Connect must run before the customer checks and the batch call below.
        Dim b As New BusinessNXT(companyId)
        b.Connect()

        Dim setup As New Setup

        Dim nxtVouchers As New List(Of BusinessNXT.Voucher)
        For Each v In vouchers

            'I tilfelle det ligger inn nullpostering grunnet feil i systemet
            If v.VatCode >= 0 AndAlso Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then

                ' Existence is checked by the line's account, and a missing customer is created
                ' with CustomerNo and contact fields. Lines dropped by the filter never trigger
                ' creation.
                If Not v.Customer Is Nothing Then
                    If Not b.CustomerExists(v.Account) Then
                        Dim associate As New BusinessNXT.Associate
                        associate.customerNo = v.Customer.CustomerNo
                        associate.name = v.Customer.Name
                        associate.addressLine1 = v.Customer.MailingAddress
                        associate.addressLine2 = v.Customer.MailingAddress2
                        associate.postCode = v.Customer.MailingZip
                        associate.postalArea = v.Customer.MailingCity
                        associate.companyNo = v.Customer.CompanyNo
                        associate.emailAddress = v.Customer.Email
                        associate.phone = v.Customer.Telephone
                        associate.mobilePhone = v.Customer.Phone
                        b.CreateCustomer(associate)
                    End If
                End If

                Dim nxtVoucher As New BusinessNXT.Voucher
                nxtVoucher.voucherNo = v.VoucherNo

                ' Customer lines, except daily takings lines, get credit-note type 12 when
                ' negative or invoice type 11 otherwise; everything else gets general type 6. A
                ' non-empty setup value replaces the default.
                If v.AccountType = AccountTypeEnum.Customer AndAlso v.VoucherType <> VoucherTypeEnum.SelviFenLine Then
                    If v.Amount < 0 Then
                        ' A non-empty setup value must be numeric, because CInt throws on other
                        ' text.
                        If setup.VoucherTypeCreditNote = String.Empty Then
                            nxtVoucher.voucherType = 12
                        Else
                            nxtVoucher.voucherType = CInt(setup.VoucherTypeCreditNote)
                        End If
                    Else
                        If setup.VoucherTypeInvoice = String.Empty Then
                            nxtVoucher.voucherType = 11
                        Else
                            nxtVoucher.voucherType = CInt(setup.VoucherTypeInvoice)
                        End If
                    End If
                Else
                    If setup.VoucherTypeGeneral = String.Empty Then
                        nxtVoucher.voucherType = 6
                    Else
                        nxtVoucher.voucherType = CInt(setup.VoucherTypeGeneral)
                    End If
                End If
                nxtVoucher.text = v.Description
                Dim vatCode As Integer
                ' VatCode 0 on a sales line uses the free code, or 4 when it is empty; VatCode 0
                ' on other account types sends 0. A positive code uses the cached external code
                ' when one is set.
                If v.VatCode = 0 Then
                    If v.AccountType = AccountTypeEnum.Sales Then
                        If String.IsNullOrEmpty(v.FreeVatCode) Then
                            'Defualt er Norge uten for vatsonet
                            vatCode = 4
                        Else
                            vatCode = CInt(v.FreeVatCode)
                        End If
                    Else
                        vatCode = 0
                    End If
                Else
                    If String.IsNullOrWhiteSpace(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode) Then
                        ' Without an external code, the percentage picks the code: 6 to 12 gives
                        ' 15, 13 to 18 gives 13, and anything else gives 3. For example, 15 gives
                        ' 13 and 25 gives 3.
                        Select Case PELLANOR.Cache(Of Vat).GetID(v.VatCode).Percentage
                            Case 6 To 12
                                vatCode = 15
                            Case 13 To 18
                                vatCode = 13
                            Case Else
                                vatCode = 3
                        End Select
                    Else
                        vatCode = CInt(PELLANOR.Cache(Of Vat).GetID(v.VatCode).ExternalVatCode)
                    End If
                End If
                ' Each line fills only one side: debit account and tax code when Debit is
                ' positive, otherwise credit account and tax code.
                If v.Debit > 0 Then
                    nxtVoucher.debitAccountNo = v.Debit
                    nxtVoucher.debitTaxCode = vatCode
                Else
                    nxtVoucher.creditAccountNo = v.Credit
                    nxtVoucher.creditTaxCode = vatCode
                End If
                nxtVoucher.amountDomestic = v.AccountingBrtoAmount
                ' Dates are sent as year*10000 + month*100 + day, an integer whose digits read
                ' yyyyMMdd; value date and due date use the same form.
                nxtVoucher.voucherDate = v.VoucherDate.Year * 10000 + v.VoucherDate.Month * 100 + v.VoucherDate.Day
                nxtVoucher.valueDate = nxtVoucher.voucherDate

                ' For customer lines paid in cash, the invoice number becomes a cross-reference.
                ' Other customer lines, except daily takings, are marked as invoices numbered by
                ' the voucher number, with a due date when one exists.
                If v.AccountType = AccountTypeEnum.Customer Then
                    If v.VoucherType = VoucherTypeEnum.InvoicePaidCash Then
                        If v.InvoiceNo > 0 Then nxtVoucher.crossReference = CStr(v.InvoiceNo)
                    Else
                        If v.VoucherType <> VoucherTypeEnum.SelviFenLine Then
                            nxtVoucher.invoiceNo = v.VoucherNo
                            If v.DueDate.HasValue Then nxtVoucher.dueDate = v.DueDate.Value.Year * 10000 + v.DueDate.Value.Month * 100 + v.DueDate.Value.Day
                        End If
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(v.KidCode) Then
                    nxtVoucher.cid = v.KidCode
                End If

                ' Department, project and object map straight to org units 1, 2 and 4; zero values
                ' are sent as they are.
                nxtVoucher.orgUnit1 = v.Department
                nxtVoucher.orgUnit2 = v.Project
                nxtVoucher.orgUnit4 = v.AcObject

                nxtVouchers.Add(nxtVoucher)
            End If
        Next

        ' The guard also ensures vouchers(0) exists for the origin check below.
        If nxtVouchers.Count > 0 Then

            Dim postResult As String = Nothing

            ' The batch name depends only on the first line's origin, so a list is expected to
            ' come from one journal. Any other origin leaves postResult as Nothing and nothing is
            ' sent.
            Select Case vouchers(0).VoucherOrigin
                Case VoucherOriginEnum.CashJournal
                    postResult = b.CreateBatch("Galderel kassejournal " & journalNo, nxtVouchers, setup)
                Case VoucherOriginEnum.InvoiceJournal
                    postResult = b.CreateBatch("Galderel fakturajournal " & journalNo, nxtVouchers, setup)
                Case VoucherOriginEnum.WebJournal
                    postResult = b.CreateBatch("Galderel webjournal " & journalNo, nxtVouchers, setup)
            End Select

            ' Any non-empty result from the batch call is treated as rejection text. It is
            ' written, overwriting any earlier file, in code page 1252 next to the given filename
            ' with its extension changed.
            If Not String.IsNullOrWhiteSpace(postResult) Then
                filename = Path.ChangeExtension(filename, "_Feilmeldinger.txt")
                Using writer As New StreamWriter(filename, False, System.Text.Encoding.GetEncoding(1252))
                    writer.Write(postResult)
                End Using
                returnfilename = filename
            End If

        End If

        ' Nothing unless a rejection file was written.
        Return returnfilename

    End Function

End Class
