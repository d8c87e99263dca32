' Shared helpers that turn vouchers into accounting-system output. VouchersToDisk picks one writer
' or sender for each AccountingJournalTypeEnum value and gathers the strings those calls return.
' GetLoginToken logs in to the configured system and returns request headers. A shared Vat cache
' lives only for the length of a VouchersToDisk call, and currency lookups share the lazily built
' mCurrencies list, which RefreshCurrencies replaces. The MakeFields, StripChars, MakeCsv and
' QuoteField helpers join value lists into one separated line, replacing or quoting characters
' that would break the field layout.
Imports C1.C1Excel
Imports ElectronicVouchers_XLEDGER
Imports ElectronicVouchers_Procountor


Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Returns True for exactly the seventeen journal types listed in the first Case. Every other
    ''' enum value falls to Case Else and gets False, so a new journal type counts as False until it
    ''' is added to that list.
    ''' </summary>
    Public Shared Function MustSpecifyEachInvoice(value As AccountingJournalTypeEnum) As Boolean
        Select Case value
            ' Several systems share one Case, so adding or removing a type here changes its answer
            ' without touching any other branch.
            Case AccountingJournalTypeEnum.Mamut,
                 AccountingJournalTypeEnum.Axapta,
                 AccountingJournalTypeEnum.n4bAX,
                 AccountingJournalTypeEnum.TFSevenOffice,
                 AccountingJournalTypeEnum.Agro,
                 AccountingJournalTypeEnum.Matrix,
                 AccountingJournalTypeEnum.Tripletex,
                 AccountingJournalTypeEnum.Ajour,
                 AccountingJournalTypeEnum.PowerOfficeGo,
                 AccountingJournalTypeEnum.Procountor,
                 AccountingJournalTypeEnum.SIE4,
                 AccountingJournalTypeEnum.VismaEAccounting,
                 AccountingJournalTypeEnum.TripletexApi,
                 AccountingJournalTypeEnum.VismaDotNet,
                 AccountingJournalTypeEnum.Fiken,
                 AccountingJournalTypeEnum.PowerOfficeGoApi,
                 AccountingJournalTypeEnum.TripletexNewApi
                Return True

            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Drops the cached currency list by assigning a newly constructed SmartList, so later
    ''' GetCurrency and GetAccountingCurrencyCode calls search the new list.
    ''' </summary>
    Private Shared Sub RefreshCurrencies()
        mCurrencies = New PELLANOR.SmartList(Of Currency)(True)
    End Sub

    ''' <summary>
    ''' Null ISO returns Nothing before the shared list is touched, so a missing code never forces
    ''' the list to be built.
    ''' </summary>
    Private Shared Function GetCurrency(ISO As String) As Currency
        If ISO Is Nothing Then
            Return Nothing
        End If

        ' Builds the shared list on first use; RefreshCurrencies is the only other place that
        ' replaces it.
        If mCurrencies Is Nothing Then
            mCurrencies = New PELLANOR.SmartList(Of Currency)(True)
        End If

        ' Linear search that compares both codes upper-cased, so "nok" finds an item whose ISO is
        ' "NOK"; the first match wins if codes repeat, and no match returns Nothing.
        For Each item As Currency In mCurrencies
            If item.ISO.ToUpper = ISO.ToUpper Then
                Return item
            End If
        Next item

        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as GetCurrency, but it returns the matched item's AccountingCurrencyCode. A null
    ''' ISO and a code with no match both return String.Empty, so callers cannot tell either case
    ''' from an item whose code is empty.
    ''' </summary>
    Private Shared Function GetAccountingCurrencyCode(ISO As String) As String
        If ISO Is Nothing Then
            Return String.Empty
        End If

        ' Shares the lazy creation with GetCurrency, so whichever of the two runs first builds
        ' mCurrencies.
        If mCurrencies Is Nothing Then
            mCurrencies = New PELLANOR.SmartList(Of Currency)(True)
        End If

        For Each item As Currency In mCurrencies
            If item.ISO.ToUpper = ISO.ToUpper Then
                Return item.AccountingCurrencyCode
            End If
        Next item

        Return String.Empty
    End Function

    ''' <summary>
    ''' Sends the vouchers to the writer for AccountingJournalType and returns the non-null strings
    ''' those writers give back. Some branches add two results (MultiSoft, Mamut, BAS, and Tripletex
    ''' without orders), and some add a whole list through AddRange. A journal type with no Case
    ''' adds nothing and returns an empty list without an error.
    ''' </summary>
    Public Shared Function VouchersToDisk(ByRef FileName As String, Vouchers As List(Of Voucher), AccountingJournalType As AccountingJournalTypeEnum,
                                           JournalNo As Integer,
                                           Username As String, Password As String, AgreementNo As String, orders As PELLANOR.SmartList(Of Order)) As List(Of String)
        ' An empty voucher list returns an empty result at once, before any cache fill or writer
        ' call. This holds even when orders are supplied, so the Tripletex invoice paths also need
        ' at least one voucher.
        If Vouchers.Count > 0 Then
            Dim list As New List(Of String)

            ' The Finally below clears the Vat cache on both success and exception. The Catch only
            ' rethrows, so the caller still sees the original exception.
            Try
                ' Fyller inn cache med alle mva poster, siden de brukes flere ganger, mye raskere dette...
                PELLANOR.Cache(Of Vat).FillCache(New PELLANOR.SmartList(Of Vat)(True))
                ' *************************************

                Select Case AccountingJournalType
                    ' Each Case hands FileName and the voucher list to one format-specific method;
                    ' the credential and agreement arguments are passed only to the branches that
                    ' use them.
                    Case AccountingJournalTypeEnum.Scenario
                        list.Add(ElectronicVouchers.ScenarioVouchersToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VismaGlobal
                        ' The three VismaGlobal variants share one writer. The plain and Swedish
                        ' variants differ only in the date format string; the extended variant
                        ' passes Nothing for the format and True for the last flag.
                        list.Add(ElectronicVouchers.GlobalVouchersToDisk(FileName, Vouchers, "ddMMyy", False))

                    Case AccountingJournalTypeEnum.VismaGlobalExtended
                        list.Add(ElectronicVouchers.GlobalVouchersToDisk(FileName, Vouchers, Nothing, True))

                    Case AccountingJournalTypeEnum.VismaGlobalSwedish
                        list.Add(ElectronicVouchers.GlobalVouchersToDisk(FileName, Vouchers, "yyyy.MM.dd", False))

                    Case AccountingJournalTypeEnum.MultiSoft
                        list.Add(ElectronicVouchers.MultiSoftCustomersToDisk(FileName, Vouchers))
                        list.Add(ElectronicVouchers.MultiSoftVouchersToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VismaBusiness
                        ' Passes String.Empty as the field list, while the VBSpecial branch below
                        ' calls the same writer with an explicit field list.
                        list.Add(ElectronicVouchers.BusinessVouchersToDisk(FileName, Vouchers, String.Empty, AgreementNo))

                    Case AccountingJournalTypeEnum.DISystemer
                        list.Add(ElectronicVouchers.DIDataToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Mamut
                        list.Add(ElectronicVouchers.MamutCustomersToDisk(FileName, Vouchers))
                        list.Add(ElectronicVouchers.MamutVouchersToDisk(FileName, Vouchers, AgreementNo, False))

                    Case AccountingJournalTypeEnum.Tripletex
                        ' Without orders, this type writes a customer file and voucher lines
                        ' through the GBAC15 and Mamut writers. With orders, it sends the orders
                        ' as invoices instead and ignores the vouchers.
                        If orders Is Nothing Then
                            list.Add(ElectronicVouchers.GBAC15CustomersToDisk(FileName, Vouchers))
                            list.Add(ElectronicVouchers.MamutVouchersToDisk(FileName, Vouchers, AgreementNo, False))
                        Else
                            list.Add(ElectronicVouchers.SendInvoicesToTripletex(FileName, orders))
                        End If

                    Case AccountingJournalTypeEnum.Zirius
                        list.Add(ElectronicVouchers.ZiriusVouchersToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Duett
                        list.AddRange(ElectronicVouchers.DuettToDisk(FileName, Vouchers, False))

                    Case AccountingJournalTypeEnum.DuettEnterprise
                        list.AddRange(ElectronicVouchers.DuettToDisk(FileName, Vouchers, True))

                    Case AccountingJournalTypeEnum.InfoEasy
                        list.Add(ElectronicVouchers.InfoEasyToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.ALTALIO
                        list.Add(ElectronicVouchers.ALTALIOToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VismaRubicon
                        list.Add(ElectronicVouchers.RubiconVouchersToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Axapta
                        list.Add(ElectronicVouchers.AxaptaToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VBSpecial
                        list.Add(ElectronicVouchers.BusinessVouchersToDisk(FileName, Vouchers, "@WaVo (VoNo, VoDt, ValDt, VoTp, Txt, DbAcCl, DbAcNo, DbTrnCl, DbTxCd, CrAcCl, CrAcNo, CrTrnCl, CrTxCd, Am, InvoNo, AgRef, PmtTrm, DueDt, CurAm, ExRt, R2, R3, R1, Cur, VatAm, TransSt, CID)", AgreementNo))

                    Case AccountingJournalTypeEnum.UniMicro
                        list.Add(ElectronicVouchers.UniMicroToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.BAS
                        list.Add(ElectronicVouchers.BASCustomersToDisk(FileName, Vouchers))
                        list.Add(ElectronicVouchers.BASVouchersToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VismaAvendo
                        list.Add(ElectronicVouchers.AvendoToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.TFSevenOffice
                        list.Add(ElectronicVouchers.SendTo24SevenOffice(FileName, Vouchers, JournalNo, Username, Password))

                    Case AccountingJournalTypeEnum.n4bAX
                        list.AddRange(ElectronicVouchers.n4bAXToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Akelius
                        list.Add(ElectronicVouchers.AkeliusToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.economic
                        ' If TryParse fails, companyNo stays 0 and is still passed on; no error is
                        ' raised here.
                        Dim companyNo As Integer
                        Integer.TryParse(AgreementNo, companyNo)
                        list.Add(ElectronicVouchers.SendToeconomic(FileName, Vouchers, JournalNo, Username, Password, companyNo))

                    Case AccountingJournalTypeEnum.Formula
                        list.Add(ElectronicVouchers.FormulaToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Agro
                        list.Add(ElectronicVouchers.AgroToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.XLEDGER
                        list.Add(ElectronicVouchers.XLEDGERToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Sage50
                        list.AddRange(ElectronicVouchers.Sage50ToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Matrix
                        list.Add(ElectronicVouchers.MatrixToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VismaContracting
                        list.AddRange(ElectronicVouchers.VismaContractingToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.XLEDGER_AR10
                        ' XLEDGER_AR10 reuses the Mamut voucher writer with the last flag True,
                        ' where the Mamut branch passes False.
                        list.Add(ElectronicVouchers.MamutVouchersToDisk(FileName, Vouchers, AgreementNo, True))

                    Case AccountingJournalTypeEnum.Ajour
                        list.Add(ElectronicVouchers.AjourToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.PowerOfficeGo
                        list.Add(ElectronicVouchers.PowerOfficeGoToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Procountor
                        list.Add(ElectronicVouchers.ProcountorToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Maritech
                        list.Add(ElectronicVouchers.MaritechToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.Agresso
                        list.Add(ElectronicVouchers.AgressoToDisk(FileName, Vouchers, AgreementNo, JournalNo))

                    Case AccountingJournalTypeEnum.AgressoSpesial
                        list.Add(ElectronicVouchers.AgressoToDiskSpesial(FileName, Vouchers, AgreementNo, JournalNo))

                    Case AccountingJournalTypeEnum.VismaEnterprise
                        list.Add(ElectronicVouchers.VismaEnterpriseToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.SIE4
                        list.Add(ElectronicVouchers.Sie4ToDisk(FileName, Vouchers))

                    Case AccountingJournalTypeEnum.VismaEAccounting
                        list.Add(ElectronicVouchers.SendToVismaEAccounting(FileName, Vouchers, Username, JournalNo))

                    ' Five journal types share one sender, so they differ only in the credentials
                    ' and agreement number passed through.
                    Case AccountingJournalTypeEnum.UniMicroApi, AccountingJournalTypeEnum.UniDNB, AccountingJournalTypeEnum.UniSR,
                         AccountingJournalTypeEnum.UniEika, AccountingJournalTypeEnum.UniSbSor
                        list.Add(ElectronicVouchers.SendToUniMicro(FileName, Vouchers, JournalNo, Username, Password, AgreementNo))

                    ' Same split as Tripletex: vouchers go through SendToTripletex unless orders
                    ' are given. TripletexNewApi below differs only in using
                    ' PostInvoicesToTripletex, which also takes Username.
                    Case AccountingJournalTypeEnum.TripletexApi
                        If orders Is Nothing Then
                            list.Add(ElectronicVouchers.SendToTripletex(FileName, Vouchers, JournalNo, Username, AgreementNo))
                        Else
                            list.Add(ElectronicVouchers.SendInvoicesToTripletex(FileName, orders))
                        End If

                    Case AccountingJournalTypeEnum.TripletexNewApi
                        If orders Is Nothing Then
                            list.Add(ElectronicVouchers.SendToTripletex(FileName, Vouchers, JournalNo, Username, AgreementNo))
                        Else
                            list.Add(ElectronicVouchers.PostInvoicesToTripletex(FileName, orders, Username))
                        End If

                    Case AccountingJournalTypeEnum.VismaDotNet
                        list.Add(ElectronicVouchers.SendToAltalioApi(FileName, Vouchers, JournalNo))

                    Case AccountingJournalTypeEnum.Fiken
                        list.Add(ElectronicVouchers.SendToFiken(Vouchers, JournalNo, Username))

                    Case AccountingJournalTypeEnum.PowerOfficeGoApi
                        list.Add(ElectronicVouchers.SendToPowerOfficeGoApi(Vouchers, JournalNo, Username))

                    Case AccountingJournalTypeEnum.WS_Voucher
                        ' Both this branch and BusinessNXT check the pro flag before sending, so
                        ' without it nothing reaches the remote system and the caller gets a
                        ' WarningException.
                        If Not Setup.SharedProVersion Then
                            Throw New ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne bruke Visma Enterprise (Ws_Voucher)")
                        End If

                        list.Add(ElectronicVouchers.SendToWS_Voucher(Vouchers, JournalNo, AgreementNo, Username, Password))

                    Case AccountingJournalTypeEnum.BusinessNXT
                        If Not Setup.SharedProVersion Then
                            Throw New ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne bruke Visma Business NXT")
                        End If

                        Dim tryCompanyNo As Long
                        ' Validating with TryParse first means a non-numeric agreement number
                        ' gives a readable WarningException instead of the cast exception CLng
                        ' would raise on the next line.
                        If Not Long.TryParse(AgreementNo, tryCompanyNo) Then
                            Throw New ComponentModel.WarningException("Firmanummer må være ett tall (Visma Business NXT)")
                        End If

                        list.Add(ElectronicVouchers.SendToBusinessNXT(FileName, Vouchers, JournalNo, CLng(AgreementNo)))
                End Select
            Catch ex As Exception
                Throw
            Finally
                ' Runs whether the Select finished or threw, so the Vat cache filled above never
                ' outlives this call.
                PELLANOR.Cache(Of Vat).ClearCache()
            End Try

            ' Walks backwards so each RemoveAt shifts only entries already checked. For example,
            ' {a, Nothing, b} keeps index 2, removes index 1, keeps index 0 and ends as {a, b}.
            For index As Integer = list.Count - 1 To 0 Step -1
                If list(index) Is Nothing Then
                    list.RemoveAt(index)
                End If
            Next

            Return list

        Else
            Return New List(Of String)
        End If
    End Function

    ''' <summary>
    ''' Returns request headers keyed "x-altalio-..." that carry the accounting system name and its
    ''' session, bearer or credentials. It throws a WarningException when the login fails or when no
    ''' single company can be chosen.
    ''' </summary>
    Public Shared Function GetLoginToken(setup As Setup) As Dictionary(Of String, String)
        ' The pro check runs before the null check below, so a non-pro setup throws before any
        ' login is tried.
        If Not Setup.SharedProVersion Then
            Throw New ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne slå opp poster i regnskapssystemet")
        End If

        ' A missing setup is replaced by a new Setup, so the Select reads whatever journal type
        ' and credentials a fresh Setup holds.
        If setup Is Nothing Then
            setup = New Setup()
        End If

        Dim data As New Dictionary(Of String, String)
        Select Case setup.AccountingJournalType
            Case AccountingJournalTypeEnum.TFSevenOffice
                Dim result As String

                ' A username containing "@" uses the Login, GetIdentities and SetIdentity sequence
                ' of the AuthenticateService proxy. Any other username uses the client-credential
                ' login further down. Both branches store the Login result as the session id
                ' header.
                If setup.AccountingJournalUsername.Contains("@") Then
                    Dim authenticate As New com.m24sevenoffice.AuthenticateService.Authenticate
                    Dim credential As New com.m24sevenoffice.AuthenticateService.Credential()
                    credential.Username = setup.AccountingJournalUsername
                    credential.Password = setup.AccountingJournalPassword
                    credential.ApplicationId = New Guid("00000000-0000-0000-0000-000000000000")

                    result = authenticate.Login(credential)
                    If String.IsNullOrWhiteSpace(result) Then
                        Throw New ComponentModel.WarningException("Feil brukernavn eller passord for 24SO")
                    End If

                    ' The returned session id is stored as an ASP.NET_SessionId cookie in a new
                    ' container. GetIdentities and SetIdentity then run inside that logged-in
                    ' session.
                    Dim cookie As New Net.Cookie("ASP.NET_SessionId", result)
                    authenticate.CookieContainer = New Net.CookieContainer()
                    authenticate.CookieContainer.Add(New Uri(authenticate.Url), cookie)

                    Dim identities As com.m24sevenoffice.AuthenticateService.Identity() = authenticate.GetIdentities()
                    ' With exactly one identity, SetIdentity is never called and the session is
                    ' used as is. Zero identities throw, and more than one must be narrowed to a
                    ' single identity below.
                    If identities.Count() = 0 Then
                        Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
                    ElseIf identities.Count() > 1 Then
                        Dim identity As com.m24sevenoffice.AuthenticateService.Identity = Nothing
                        ' With no agreement number set, the company is matched by client name,
                        ' compared case-insensitively with either SharedName or SharedName2; the
                        ' first match is taken.
                        If String.IsNullOrWhiteSpace(setup.AccountingJournalAgreementNo) Then
                            identity = (From item In identities Where item.Client.Name.ToLower = Setup.SharedName.ToLower OrElse
                                                                      item.Client.Name.ToLower = Setup.SharedName2.ToLower).FirstOrDefault

                            If identity Is Nothing Then
                                If String.IsNullOrWhiteSpace(Setup.SharedName2) Then
                                    Throw New ComponentModel.WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i Galderel: " & Setup.SharedName)
                                Else
                                    Throw New ComponentModel.WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i Galderel: " & Setup.SharedName & " eller " & Setup.SharedName2)
                                End If
                            End If
                        Else
                            Dim clientId As Long
                            ' A numeric agreement number is matched against Client.Id, so "1234"
                            ' selects the identity whose client id is 1234. A non-numeric one is
                            ' compared case-insensitively with client names instead.
                            If Long.TryParse(setup.AccountingJournalAgreementNo, clientId) Then
                                identity = (From item In identities Where item.Client.Id = clientId).FirstOrDefault
                                If identity Is Nothing Then
                                    Throw New ComponentModel.WarningException($"Bruker hadde tilgang til flere firmaer, men ingen hadde klient id lik det som var angitt i oppsett i Galderel: {clientId}")
                                End If
                            Else
                                identity = (From item In identities Where item.Client.Name.ToLower = setup.AccountingJournalAgreementNo.ToLower).FirstOrDefault
                                If identity Is Nothing Then
                                    Throw New ComponentModel.WarningException($"Bruker hadde tilgang til flere firmaer, men ingen hadde navn lik det som var angitt i oppsett i Galderel: {setup.AccountingJournalAgreementNo}")
                                End If
                            End If
                        End If
                        ' Reached only with a non-null identity, because every path that finds
                        ' none throws first.
                        authenticate.SetIdentity(identity)
                    End If
                Else
                    Dim authenticate As New m24sevenoffice.Authenticate.Authenticate
                    Dim credential As New m24sevenoffice.Authenticate.Credential
                    credential.Username = setup.AccountingJournalUsername
                    credential.Password = setup.AccountingJournalPassword
                    credential.Type = m24sevenoffice.Authenticate.CredentialType.Client

                    result = authenticate.Login(credential)
                    If String.IsNullOrWhiteSpace(result) Then
                        Throw New ComponentModel.WarningException("Feil brukernavn eller passord for 24SO")
                    End If
                End If

                data.Add("x-altalio-accountingsystem", "TwentyfourSevenOffice")
                data.Add("x-altalio-accountingsessionid", result)

            Case AccountingJournalTypeEnum.UniMicroApi
                ' Logg inn på Unimicro
                Dim uniMicroClient As New UniMicro()
                ' Connect returns Nothing on failure, String.Empty when nothing needs saving, and
                ' otherwise a value that replaces the stored username. Fiken and VismaEAccounting
                ' below handle Connect the same way.
                Dim login = uniMicroClient.Connect(setup.AccountingJournalUsername)
                If login Is Nothing Then
                    Throw New ComponentModel.WarningException("Kunne ikke koble til Unimicro (" & uniMicroClient.LastErrorMessage & ")")
                ElseIf login <> String.Empty Then
                    Setup.UpdateAccountingJournalUsername(login)
                End If

                ' These headers are added before the company lookup. If the lookup throws, the
                ' dictionary is discarded along with them.
                data.Add("x-altalio-accountingsystem", "Unimicro")
                data.Add("x-altalio-accountingbearer", uniMicroClient.Bearer)

                ' Sjekk om det er mer enn et firma
                Dim companies = uniMicroClient.GetCompanies()

                If companies Is Nothing Then
                    Throw New ComponentModel.WarningException("Fant ingen firmaer å koble til (" & uniMicroClient.LastErrorMessage & ")")
                End If

                ' A single company is used without checking its organisation number. With several,
                ' the first whose number matches setup.CompanyNo is chosen; both numbers pass
                ' through UBL.GetOnlyDigits before comparing.
                If companies.Count = 1 Then
                    data.Add("x-altalio-accountingcompanykey", companies(0).Key)

                ElseIf companies.Count > 1 Then
                    Dim found As Boolean
                    For Each companyItem In companies
                        If (UBL.GetOnlyDigits(companyItem.OrganizationNumber) = UBL.GetOnlyDigits(setup.CompanyNo)) Then
                            data.Add("x-altalio-accountingcompanykey", companyItem.Key)
                            found = True
                            Exit For
                        End If
                    Next

                    ' found is set only where a header was added, so exactly one company key
                    ' header is added, or the method throws.
                    If found Then
                    Else
                        Throw New ComponentModel.WarningException($"Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({UBL.GetOnlyDigits(setup.CompanyNo)})")
                    End If
                Else
                    Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
                End If

            Case AccountingJournalTypeEnum.Fiken
                ' Logg inn på Fiken
                Dim fikenClient As New Fiken()
                Dim login = fikenClient.Connect(setup.AccountingJournalUsername)
                If login Is Nothing Then
                    Throw New ComponentModel.WarningException("Kunne ikke koble til Fiken (" & fikenClient.LastErrorMessage & ")")
                ElseIf login <> String.Empty Then
                    Setup.UpdateAccountingJournalUsername(login)
                End If

                ' Sjekk om det er mer enn et firma
                Dim companies = fikenClient.GetCompanies()

                data.Add("x-altalio-accountingsystem", "Fiken")
                data.Add("x-altalio-accountingbearer", fikenClient.Bearer)

                ' Fiken uses the company slug rather than a key, and throws if the chosen company
                ' lacks API access. With several companies, API access is checked only on the
                ' company whose organisation number matches.
                If companies.Count = 1 Then
                    If Not companies(0).hasApiAccess Then
                        Throw New ComponentModel.WarningException("API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
                    End If
                    data.Add("x-altalio-accountingcompanyslug", companies(0).slug)

                ElseIf companies.Count > 1 Then
                    Dim found As Boolean
                    For Each companyItem In companies
                        If (UBL.GetOnlyDigits(companyItem.organizationNumber) = UBL.GetOnlyDigits(setup.CompanyNo)) Then
                            If Not companyItem.hasApiAccess Then
                                Throw New ComponentModel.WarningException("API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
                            End If

                            data.Add("x-altalio-accountingcompanyslug", companyItem.slug)
                            found = True
                            Exit For
                        End If
                    Next

                    If found Then
                    Else
                        Throw New ComponentModel.WarningException($"Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({UBL.GetOnlyDigits(setup.CompanyNo)})")
                    End If
                Else
                    Throw New ComponentModel.WarningException("Bruker hadde ikke tilgang til noen firmaer")
                End If

            Case AccountingJournalTypeEnum.TripletexApi, AccountingJournalTypeEnum.TripletexNewApi
                Dim tripletexClient As New Tripletex()
                ' Connect returns a Boolean here. On success the username header is the fixed "0",
                ' and the password header carries the client's Username property.
                If tripletexClient.Connect(setup.AccountingJournalUsername) Then
                    data.Add("x-altalio-accountingsystem", "Tripletex")
                    data.Add("x-altalio-accountingusername", "0")
                    data.Add("x-altalio-accountingpassword", tripletexClient.Username)
                Else
                    Throw New ComponentModel.WarningException("Kunne ikke logge inn på Tripletex: " + tripletexClient.LastErrorMessage)
                End If

            Case AccountingJournalTypeEnum.PowerOfficeGoApi
                Dim powerOfficeGoClient As New PowerOfficeGo
                ' Connect's return value is not inspected; the bearer header holds whatever Bearer
                ' contains after the call.
                powerOfficeGoClient.Connect(setup.AccountingJournalUsername)
                data.Add("x-altalio-accountingsystem", "PowerOfficeGo")
                data.Add("x-altalio-accountingbearer", powerOfficeGoClient.Bearer)

            Case AccountingJournalTypeEnum.BusinessNXT
                ' The agreement number is converted with CLng and passed to the client constructor
                ' as the company number before Connect is called.
                Dim businessNxtClient As New BusinessNXT(CLng(setup.AccountingJournalAgreementNo))
                businessNxtClient.Connect()
                data.Add("x-altalio-accountingsystem", "BusinessNXT")
                data.Add("x-altalio-accountingbearer", businessNxtClient.Bearer)

            Case AccountingJournalTypeEnum.WS_Voucher
                ' No login call is made for this type; the stored username and password go
                ' straight into the headers.
                data.Add("x-altalio-accountingsystem", "VismaEnterprise")
                data.Add("x-altalio-accountingusername", setup.AccountingJournalUsername)
                data.Add("x-altalio-accountingpassword", setup.AccountingJournalPassword)

            Case AccountingJournalTypeEnum.VismaEAccounting
                ' Logg inn på Visma EAccounting
                Dim vismaEAcc As New VismaEAccounting()
                Dim login = vismaEAcc.Connect(setup.AccountingJournalUsername)
                If login Is Nothing Then
                    Throw New ComponentModel.WarningException("Kunne ikke koble til Visma EAccounting (" & vismaEAcc.LastError & ")")
                ElseIf login <> String.Empty Then
                    Setup.UpdateAccountingJournalUsername(login)
                End If
                data.Add("x-altalio-accountingsystem", "VismaEAccounting")
                data.Add("x-altalio-accountingbearer", vismaEAcc.Bearer)

            ' This type adds no headers, so the method returns an empty dictionary without
            ' throwing.
            Case AccountingJournalTypeEnum.economic

            Case Else
                ' Any type without its own Case throws, naming the journal type in the message.
                Throw New ComponentModel.WarningException($"Oppslag for {setup.AccountingJournalType} er ikke implementert")

        End Select

        Return data
    End Function

#Region "Make fields"

    ''' <summary>
    ''' The first value is copied as is, and only later values have the separator replaced by a
    ''' space. With ';', {"a;b", "c;d"} gives "a;b;c d". An empty list returns String.Empty.
    ''' </summary>
    Private Shared Function MakeFields(values As List(Of String), separator As Char) As String
        Dim result As String = String.Empty
        If values.Count > 0 Then
            result = values(0)
            For index As Integer = 1 To values.Count - 1
                result = result & separator & values(index).Replace(separator, " ")
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Every value has both illegalChars and the separator turned into spaces before joining, so
    ''' the field count always equals the value count. With ';' and "|", {"a;b", "c|d"} gives "a b;c
    ''' d".
    ''' </summary>
    Private Shared Function MakeFields(values As List(Of String), separator As Char, illegalChars As String) As String
        Dim newValues As New List(Of String)
        For Each value As String In values
            newValues.Add(ElectronicVouchers.StripChars(value, illegalChars & separator))
        Next

        Return Join(newValues.ToArray, separator)
    End Function

    ''' <summary>
    ''' A Nothing value becomes an empty field, so later values keep their positions; each separator
    ''' inside a value becomes a space.
    ''' </summary>
    Private Shared Function MakeFields(Separator As Char, ParamArray values As String()) As String
        Dim newValues As New List(Of String)
        For Each value In values
            If value Is Nothing Then
                newValues.Add(String.Empty)
            Else
                newValues.Add(value.Replace(Separator, " "))
            End If
        Next value

        Return Join(newValues.ToArray, Separator)
    End Function

    ''' <summary>
    ''' Replaces each listed character with one space rather than deleting it, so the result keeps
    ''' the input's length. An empty illegalChars returns Value unchanged.
    ''' </summary>
    Private Shared Function StripChars(Value As String, illegalChars As String) As String
        Dim result As String = Value
        For Each Onechar As Char In illegalChars
            result = result.Replace(Onechar, " ")
        Next

        Return result
    End Function

    ''' <summary>
    ''' Quotes each value through QuoteField and joins them with the separator; an empty list
    ''' returns String.Empty.
    ''' </summary>
    Private Shared Function MakeCsv(values As List(Of String), separator As Char) As String
        Dim csv As New System.Text.StringBuilder
        If values.Count > 0 Then
            csv.Append(ElectronicVouchers.QuoteField(values(0), separator))
            For index As Integer = 1 To values.Count - 1
                csv.Append(separator & ElectronicVouchers.QuoteField(values(index), separator))
            Next
        End If

        Return csv.ToString
    End Function

    ''' <summary>
    ''' Quotes only when the value contains the separator or a double quote, and doubles any inner
    ''' quotes. With ';', the value 'x"y;z' becomes '"x""y;z"'. Nothing becomes an empty field.
    ''' </summary>
    Private Shared Function QuoteField(value As String, separator As Char) As String
        If value Is Nothing Then
            Return String.Empty
        ElseIf value.Contains(separator) OrElse value.Contains("""") Then
            Return """" & value.Replace("""", """""") & """"
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only values become a pair of quote characters, so the field is
    ''' never missing. Values containing a space or quote are wrapped in quotes, with inner quotes
    ''' escaped as backslash-quote: 'a "b"' becomes '"a \"b\""'.
    ''' </summary>
    Private Shared Function QuoteFieldSie(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return """"""
        ElseIf value.Contains(" ") OrElse value.Contains("""") Then
            Return """" & value.Replace("""", "\""") & """"
        Else
            Return value
        End If
    End Function

#End Region

End Class
