' Routes accounting voucher exports by AccountingJournalTypeEnum to a format writer or API sender,
' and returns the paths or results they produce. GetLoginToken and PostOrder likewise select on
' the configured journal type: one builds a dictionary of connection values for record lookups,
' the other posts an order. Shared state is the lazily built currency list, the Vat cache that
' exists only while an export runs, and LastErrorMessage, which PostOrder sets on failure. The
' MakeFields, StripChars and MakeCsv helpers turn value lists into separated lines, replacing
' separator characters so they cannot split a field.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Xml
Imports PELLANOR.no.galderel.webservices

Partial Public Class ElectronicVouchers


  ''' <summary>
  ''' Built on first use by GetCurrency or GetAccountingCurrencyCode and replaced by
  ''' RefreshCurrencies, so every lookup after that scans the same list until it is refreshed.
  ''' </summary>
  Private Shared mCurrencies As SmartList(Of Currency)

  ''' <summary>
  ''' Returns True for each journal type named in the Case list and False for every other member,
  ''' including any enum value added later, which falls through to the False branch unless it is
  ''' added here.
  ''' </summary>
  Public Shared Function MustSpecifyEachInvoice(value As AccountingJournalTypeEnum) As Boolean
    Select Case value
      Case AccountingJournalTypeEnum.Mamut, AccountingJournalTypeEnum.Axapta, AccountingJournalTypeEnum.n4bAX, AccountingJournalTypeEnum.TFSevenOffice,
      AccountingJournalTypeEnum.Agro, AccountingJournalTypeEnum.Matrix, AccountingJournalTypeEnum.Tripletex, AccountingJournalTypeEnum.Ajour,
      AccountingJournalTypeEnum.PowerOfficeGo, AccountingJournalTypeEnum.Procountor, AccountingJournalTypeEnum.SIE4,
      AccountingJournalTypeEnum.VismaEAccounting, AccountingJournalTypeEnum.TripletexApi, AccountingJournalTypeEnum.VismaDotNet,
      AccountingJournalTypeEnum.Fiken, AccountingJournalTypeEnum.PowerOfficeGoApi, AccountingJournalTypeEnum.TripletexNewApi,
      AccountingJournalTypeEnum.Systima
        Return True
    End Select
    Return False
  End Function

  ''' <summary>
  ''' Replaces the cached list with a new one, so the next lookup sees currencies loaded after the
  ''' first build.
  ''' </summary>
  Private Shared Sub RefreshCurrencies()
    mCurrencies = New SmartList(Of Currency)(True)
  End Sub

  ''' <summary>
  ''' Matches case-insensitively by upper-casing both sides, so "nok" finds a currency stored as
  ''' "NOK"; returns Nothing for a Nothing ISO or when no currency matches.
  ''' </summary>
  Private Shared Function GetCurrency(ISO As String) As Currency
    If ISO Is Nothing Then Return Nothing
    If mCurrencies Is Nothing Then mCurrencies = New SmartList(Of Currency)(True)
    For Each pCurrency As Currency In mCurrencies
      If pCurrency.ISO.ToUpper = ISO.ToUpper Then Return pCurrency
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Same scan as GetCurrency but returns the matched currency's AccountingCurrencyCode; a Nothing
  ''' ISO or no match gives String.Empty rather than Nothing, so callers can write the result
  ''' straight into a field.
  ''' </summary>
  Private Shared Function GetAccountingCurrencyCode(ISO As String) As String
    If ISO Is Nothing Then Return String.Empty
    If mCurrencies Is Nothing Then mCurrencies = New SmartList(Of Currency)(True)
    For Each pCurrency As Currency In mCurrencies
      If pCurrency.ISO.ToUpper = ISO.ToUpper Then Return pCurrency.AccountingCurrencyCode
    Next
    Return String.Empty
  End Function

  ''' <summary>
  ''' Writes or sends one batch of vouchers in the format of AccountingJournalType and returns the
  ''' paths or results collected from the chosen writer, with Nothing entries removed. Types with no
  ''' Case here add nothing, and the result is an empty list.
  ''' </summary>
  Public Shared Function VouchersToDisk(ByRef FileName As String, Vouchers As List(Of Voucher), AccountingJournalType As AccountingJournalTypeEnum, JournalNo As Integer, Username As String, Password As String, AgreementNo As String, orders As SmartList(Of Order), attachments As Dictionary(Of Integer, List(Of EmailAttachment))) As List(Of String)
    ' An empty batch returns before the Vat cache is filled, so no writer is called and nothing is
    ' cleared.
    If Vouchers.Count <= 0 Then Return New List(Of String)
    Dim FilePaths As New List(Of String)
    Try
      ' The Vat cache is filled before any writer runs and cleared in the Finally block, so it
      ' holds data only during this call, even when a writer throws.
      Cache(Of Vat).FillCache(New SmartList(Of Vat)(True))
      Select Case AccountingJournalType
        Case AccountingJournalTypeEnum.Scenario
          FilePaths.Add(ScenarioVouchersToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VismaGlobal
          FilePaths.Add(GlobalVouchersToDisk(FileName, Vouchers, "ddMMyy", False))
        Case AccountingJournalTypeEnum.VismaGlobalExtended
          FilePaths.Add(GlobalVouchersToDisk(FileName, Vouchers, Nothing, True))
        Case AccountingJournalTypeEnum.VismaGlobalSwedish
          FilePaths.Add(GlobalVouchersToDisk(FileName, Vouchers, "yyyy.MM.dd", False))
        Case AccountingJournalTypeEnum.MultiSoft
          ' Types with two steps add the customer file before the voucher file, so the returned
          ' list keeps that order.
          FilePaths.Add(MultiSoftCustomersToDisk(FileName, Vouchers))
          FilePaths.Add(MultiSoftVouchersToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VismaBusiness
          FilePaths.Add(BusinessVouchersToDisk(FileName, Vouchers, String.Empty, AgreementNo))
        Case AccountingJournalTypeEnum.DISystemer
          FilePaths.Add(DIDataToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Mamut
          FilePaths.Add(MamutCustomersToDisk(FileName, Vouchers))
          FilePaths.Add(MamutVouchersToDisk(FileName, Vouchers, AgreementNo, False))
        Case AccountingJournalTypeEnum.Tripletex
          ' When orders are supplied, the Tripletex type sends invoices instead of writing
          ' customer and voucher files, and Vouchers is not passed on.
          If orders Is Nothing Then
            FilePaths.Add(GBAC15CustomersToDisk(FileName, Vouchers))
            FilePaths.Add(MamutVouchersToDisk(FileName, Vouchers, AgreementNo, False))
          Else
            FilePaths.Add(SendInvoicesToTripletex(FileName, orders))
          End If
        Case AccountingJournalTypeEnum.Zirius
          FilePaths.Add(ZiriusVouchersToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Duett
          ' AddRange is used where the writer returns several paths, such as Duett, n4bAX, Sage50
          ' and VismaContracting.
          FilePaths.AddRange(DuettToDisk(FileName, Vouchers, False))
        Case AccountingJournalTypeEnum.DuettEnterprise
          FilePaths.AddRange(DuettToDisk(FileName, Vouchers, True))
        Case AccountingJournalTypeEnum.InfoEasy
          FilePaths.Add(InfoEasyToDisk(FileName, Vouchers, AgreementNo))
        Case AccountingJournalTypeEnum.ALTALIO
          FilePaths.Add(ALTALIOToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VismaRubicon
          FilePaths.Add(RubiconVouchersToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Axapta
          FilePaths.Add(AxaptaToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VBSpecial
          ' VBSpecial reuses the VismaBusiness writer, passing a fixed column header where
          ' VismaBusiness passes String.Empty.
          FilePaths.Add(BusinessVouchersToDisk(FileName, Vouchers, "@WaVo (VoNo, VoDt, ValDt, VoTp, Txt, DbAcCl, DbAcNo, DbTrnCl, DbTxCd, CrAcCl, CrAcNo, CrTrnCl, CrTxCd, Am, InvoNo, AgRef, PmtTrm, DueDt, CurAm, ExRt, R2, R3, R1, Cur, VatAm, TransSt, CID)", AgreementNo))
        Case AccountingJournalTypeEnum.UniMicro
          FilePaths.Add(UniMicroToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.BAS
          FilePaths.Add(BASCustomersToDisk(FileName, Vouchers))
          FilePaths.Add(BASVouchersToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VismaAvendo
          FilePaths.Add(AvendoToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.TFSevenOffice
          FilePaths.Add(SendTo24SevenOffice(FileName, Vouchers, JournalNo, Username, Password))
        Case AccountingJournalTypeEnum.n4bAX
          FilePaths.AddRange(n4bAXToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Akelius
          FilePaths.Add(AkeliusToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.economic
          Dim AgreementNumber As Integer
          ' If AgreementNo is not a whole number, TryParse leaves AgreementNumber at 0, and 0 is
          ' what gets sent.
          Int32.TryParse(AgreementNo, AgreementNumber)
          FilePaths.Add(SendToeconomic(FileName, Vouchers, JournalNo, Username, Password, AgreementNumber))
        Case AccountingJournalTypeEnum.Formula
          FilePaths.Add(FormulaToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Agro
          FilePaths.Add(AgroToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.XLEDGER
          FilePaths.Add(XLEDGERToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Sage50
          FilePaths.AddRange(Sage50ToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Matrix
          FilePaths.Add(MatrixToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VismaContracting
          FilePaths.AddRange(VismaContractingToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.XLEDGER_AR10
          ' XLEDGER_AR10 reuses the Mamut voucher writer with its last argument True and writes no
          ' customer file.
          FilePaths.Add(MamutVouchersToDisk(FileName, Vouchers, AgreementNo, True))
        Case AccountingJournalTypeEnum.Ajour
          FilePaths.Add(AjourToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.PowerOfficeGo
          FilePaths.Add(PowerOfficeGoToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Procountor
          FilePaths.Add(ProcountorToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Maritech
          FilePaths.Add(MaritechToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.Agresso
          FilePaths.Add(AgressoToDisk(FileName, Vouchers, AgreementNo, JournalNo))
        Case AccountingJournalTypeEnum.AgressoSpesial
          FilePaths.Add(AgressoToDiskSpesial(FileName, Vouchers, AgreementNo, JournalNo))
        Case AccountingJournalTypeEnum.VismaEnterprise
          FilePaths.Add(VismaEnterpriseToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.SIE4
          FilePaths.Add(Sie4ToDisk(FileName, Vouchers))
        Case AccountingJournalTypeEnum.VismaEAccounting
          FilePaths.Add(SendToVismaEAccounting(FileName, Vouchers, Username, JournalNo))
        ' All six Uni variants share one sender and differ only in the enum value.
        Case AccountingJournalTypeEnum.UniMicroApi, AccountingJournalTypeEnum.UniDNB, AccountingJournalTypeEnum.UniSR, AccountingJournalTypeEnum.UniEika,
          AccountingJournalTypeEnum.UniSbSor, AccountingJournalTypeEnum.UniAzetsComplete
          FilePaths.Add(SendToUniMicro(FileName, Vouchers, JournalNo, Username, Password, AgreementNo))
        Case AccountingJournalTypeEnum.TripletexApi
          If orders Is Nothing Then
            FilePaths.Add(SendToTripletex(FileName, Vouchers, JournalNo, Username, AgreementNo))
          Else
            FilePaths.Add(SendInvoicesToTripletex(FileName, orders))
          End If
        Case AccountingJournalTypeEnum.TripletexNewApi
          If orders Is Nothing Then
            FilePaths.Add(SendToTripletex(FileName, Vouchers, JournalNo, Username, AgreementNo))
          Else
            ' TripletexNewApi posts orders through PostInvoicesToTripletex with Username, where
            ' TripletexApi uses SendInvoicesToTripletex.
            FilePaths.Add(PostInvoicesToTripletex(FileName, orders, Username))
          End If
        Case AccountingJournalTypeEnum.VismaDotNet
          FilePaths.Add(SendToAltalioApi(FileName, Vouchers, JournalNo))
        Case AccountingJournalTypeEnum.Fiken
          FilePaths.Add(SendToFiken(Vouchers, JournalNo, Username))
        Case AccountingJournalTypeEnum.PowerOfficeGoApi
          FilePaths.Add(SendToPowerOfficeGoApi(Vouchers, JournalNo, Username))
        Case AccountingJournalTypeEnum.WS_Voucher
          ' The pro licence is checked only when this type is chosen, so other export types run
          ' without a licence.
          If Not Setup.SharedProVersion Then Throw New WarningException("Du trenger pro versjon av Galderel for å kunne bruke Visma Enterprise (Ws_Voucher)")
          FilePaths.Add(SendToWS_Voucher(Vouchers, JournalNo, AgreementNo, Username, Password, attachments))
        Case AccountingJournalTypeEnum.BusinessNXT
          If Not Setup.SharedProVersion Then Throw New WarningException("Du trenger pro versjon av Galderel for å kunne bruke Visma Business NXT")
          Dim companyNumber As Long
          ' TryParse rejects a non-numeric company number with a warning before CLng runs, so the
          ' conversion below only sees text that parsed as a Long.
          If Not Long.TryParse(AgreementNo, companyNumber) Then Throw New WarningException("Firmanummer må være ett tall (Visma Business NXT)")
          FilePaths.Add(SendToBusinessNXT(FileName, Vouchers, JournalNo, CLng(AgreementNo)))
        Case AccountingJournalTypeEnum.Systima
          If Not Setup.SharedProVersion Then Throw New WarningException("Du trenger pro versjon av Galderel for å kunne bruke Systima)")
          FilePaths.Add(SendToSystima(Vouchers, JournalNo, Username))
      End Select
    Catch ex As Exception
      ' A bare Throw rethrows with the original stack trace, and the Finally block still clears
      ' the Vat cache.
      Throw
    Finally
      Cache(Of Vat).ClearCache()
    End Try
    ' Walks backwards so RemoveAt does not shift entries not yet checked: [a, Nothing, b] checks
    ' index 2 and keeps it, removes index 1, keeps index 0, and gives [a, b].
    For I As Integer = FilePaths.Count - 1 To 0 Step -1
      If FilePaths(I) Is Nothing Then FilePaths.RemoveAt(I)
    Next
    Return FilePaths
  End Function

  ''' <summary>
  ''' Logs in to the configured accounting system and returns the values later lookups need, keyed
  ''' by x-altalio-accountingsystem plus a session id, bearer, company key or slug, or username and
  ''' password, depending on the type. The economic type returns an empty dictionary, and any type
  ''' not listed throws a WarningException.
  ''' </summary>
  Public Shared Function GetLoginToken(setup As Setup) As Dictionary(Of String, String)
    If Not Setup.SharedProVersion Then Throw New WarningException("Du trenger pro versjon av Galderel for å kunne slå opp poster i regnskapssystemet")
    ' A Nothing setup is replaced by a new Setup, so the selection below uses that object's
    ' journal type.
    If setup Is Nothing Then setup = New Setup
    Dim dict As New Dictionary(Of String, String)
    Select Case setup.AccountingJournalType
      Case AccountingJournalTypeEnum.TFSevenOffice
        Dim SessionId As String = String.Empty
        ' A username containing "@" selects the AuthenticateService client; any other username
        ' uses the m24sevenoffice.Authenticate client, which does no company selection.
        If setup.AccountingJournalUsername.Contains("@") Then
          '24SO Api
          Dim Authenticate As New com.m24sevenoffice.AuthenticateService.Authenticate
          Dim cre As New com.m24sevenoffice.AuthenticateService.Credential
          cre.Username = setup.AccountingJournalUsername
          cre.Password = setup.AccountingJournalPassword
          cre.ApplicationId = New Guid("00000000-0000-0000-0000-000000000000")
          SessionId = Authenticate.Login(cre)
          If String.IsNullOrWhiteSpace(SessionId) Then Throw New WarningException("Feil brukernavn eller passord for 24SO")
          ' The session id is set as a cookie on the service URL so that GetIdentities and
          ' SetIdentity run in the session that Login just opened.
          Dim cookie = New Net.Cookie("ASP.NET_SessionId", SessionId)
          Authenticate.CookieContainer = New Net.CookieContainer()
          Authenticate.CookieContainer.Add(New Uri(Authenticate.Url), cookie)
          Dim Identities() = Authenticate.GetIdentities
          If Identities.Count = 0 Then Throw New WarningException("Bruker hadde ikke tilgang til noen firmaer")
          ' With exactly one identity, SetIdentity is not called. With more than one, the
          ' agreement number decides the match: blank compares client names with SharedName or
          ' SharedName2, numeric compares Client.Id, and other text compares client names.
          If Identities.Count > 1 Then
            Dim Identity As com.m24sevenoffice.AuthenticateService.Identity = Nothing
            If String.IsNullOrWhiteSpace(setup.AccountingJournalAgreementNo) Then
              For Each pIdentity In Identities
                If (pIdentity.Client.Name.ToLower = Setup.SharedName.ToLower OrElse pIdentity.Client.Name.ToLower = Setup.SharedName2.ToLower) Then
                  Identity = pIdentity
                  Exit For
                End If
              Next
              If Identity Is Nothing Then
                If String.IsNullOrWhiteSpace(Setup.SharedName2) Then
                  Throw New WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i Galderel: " & Setup.SharedName)
                Else
                  Throw New WarningException("Bruker hadde tilgang til flere firmaer, men ingen hadde samme navn som firmaet i Galderel: " & Setup.SharedName & " eller " & Setup.SharedName2)
                End If
              End If
            Else
              Dim clientId As Int64
              ' Any agreement number that parses as Int64 is matched as a client id, so "1234"
              ' selects Client.Id 1234 and never a client named "1234".
              If Int64.TryParse(setup.AccountingJournalAgreementNo, clientId) Then
                For Each pIdentity In Identities
                  If pIdentity.Client.Id = clientId Then
                    Identity = pIdentity
                    Exit For
                  End If
                Next
                If Identity Is Nothing Then
                  Throw New WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men ingen hadde klient id lik det som var angitt i oppsett i Galderel: {0}", clientId))
                End If
              Else
                For Each pIdentity In Identities
                  ' Names are compared after ToLower on both sides, so the match ignores case but
                  ' still needs the exact spelling.
                  If pIdentity.Client.Name.ToLower = setup.AccountingJournalAgreementNo.ToLower Then
                    Identity = pIdentity
                    Exit For
                  End If
                Next
                If Identity Is Nothing Then Throw New WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men ingen hadde navn lik det som var angitt i oppsett i Galderel: {0}", setup.AccountingJournalAgreementNo))
              End If
            End If
            Authenticate.SetIdentity(Identity)
          End If
        Else
          '24SO Xml Web Service Api ('Gamle APi')
          Dim Authenticate As New m24sevenoffice.Authenticate.Authenticate
          Dim cre As New m24sevenoffice.Authenticate.Credential
          cre.Username = setup.AccountingJournalUsername
          cre.Password = setup.AccountingJournalPassword
          cre.Type = m24sevenoffice.Authenticate.CredentialType.Client
          SessionId = Authenticate.Login(cre)
          If String.IsNullOrWhiteSpace(SessionId) Then Throw New WarningException("Feil brukernavn eller passord for 24SO")
        End If
        dict.Add("x-altalio-accountingsystem", "TwentyfourSevenOffice")
        dict.Add("x-altalio-accountingsessionid", SessionId)
      Case AccountingJournalTypeEnum.UniMicroApi
        Dim uni As New UniMicro()
        ' Connect returns Nothing on failure and String.Empty when there is nothing to store; any
        ' other value is saved through Setup.UpdateAccountingJournalUsername before companies are
        ' read.
        Dim username As String = uni.Connect(setup.AccountingJournalUsername)
        If username Is Nothing Then Throw New WarningException("Kunne ikke koble til Unimicro (" & uni.LastErrorMessage & ")")
        If username = String.Empty Then
        Else
          Setup.UpdateAccountingJournalUsername(username)
        End If
        dict.Add("x-altalio-accountingsystem", "Unimicro")
        dict.Add("x-altalio-accountingbearer", uni.Bearer)
        Dim companies = uni.GetCompanies()
        If companies Is Nothing Then
          Throw New WarningException("Fant ingen firmaer å koble til (" & uni.LastErrorMessage & ")")
        Else
          ' One company is used as is. With several, the first whose organisation number equals
          ' setup.CompanyNo after UBL.GetOnlyDigits on both sides is chosen. An empty list throws,
          ' and so does a Nothing result.
          If companies.Count = 1 Then
            dict.Add("x-altalio-accountingcompanykey", companies(0).Key)
          Else
            If companies.Count > 1 Then
              Dim found As Boolean = False
              For Each company As UniMicro.Company In companies
                If UBL.GetOnlyDigits(company.OrganizationNumber) = UBL.GetOnlyDigits(setup.CompanyNo) Then
                  dict.Add("x-altalio-accountingcompanykey", company.Key)
                  found = True
                  Exit For
                End If
              Next
              If found = False Then
                Throw New WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({0})", UBL.GetOnlyDigits(setup.CompanyNo)))
              End If
            Else
              Throw New WarningException("Bruker hadde ikke tilgang til noen firmaer")
            End If
          End If
        End If
      Case AccountingJournalTypeEnum.Fiken
        Dim fik As New Fiken()
        Dim username As String = fik.Connect(setup.AccountingJournalUsername)
        If username Is Nothing Then Throw New WarningException("Kunne ikke koble til Fiken (" & fik.LastErrorMessage & ")")
        If username = String.Empty Then
        Else
          Setup.UpdateAccountingJournalUsername(username)
        End If
        Dim companies = fik.GetCompanies()
        dict.Add("x-altalio-accountingsystem", "Fiken")
        dict.Add("x-altalio-accountingbearer", fik.Bearer)
        ' Same company selection as the Unimicro branch, and the chosen company must also have
        ' hasApiAccess set, or a warning is thrown before its slug is added.
        If companies.Count = 1 Then
          If companies(0).hasApiAccess = False Then Throw New WarningException("API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
          dict.Add("x-altalio-accountingcompanyslug", companies(0).slug)
        Else
          If companies.Count > 1 Then
            Dim found As Boolean = False
            For Each company As Fiken.Company In companies
              If UBL.GetOnlyDigits(company.organizationNumber) = UBL.GetOnlyDigits(setup.CompanyNo) Then
                If company.hasApiAccess = False Then Throw New WarningException("API-modulen er ikke aktivert i Fiken. Denne må aktiveres før Galderel kan sende over bilag. Gjør det i Fiken, under Foretak - Abonnement/Moduler")
                dict.Add("x-altalio-accountingcompanyslug", company.slug)
                found = True
                Exit For
              End If
            Next
            If found = False Then
              Throw New WarningException(String.Format("Bruker hadde tilgang til flere firmaer, men vi fant ikke et firma med org.nr likt det i Galderel ({0})", UBL.GetOnlyDigits(setup.CompanyNo)))
            End If
          Else
            Throw New WarningException("Bruker hadde ikke tilgang til noen firmaer")
          End If
        End If

      Case AccountingJournalTypeEnum.TripletexApi, AccountingJournalTypeEnum.TripletexNewApi
        Dim tri As New Tripletex()
        ' On success the username key is the fixed text "0" and the password key carries
        ' tri.Username.
        If tri.Connect(setup.AccountingJournalUsername) Then
          dict.Add("x-altalio-accountingsystem", "Tripletex")
          dict.Add("x-altalio-accountingusername", "0")
          dict.Add("x-altalio-accountingpassword", tri.Username)
        Else
          Throw New WarningException("Kunne ikke logge inn på Tripletex: " & tri.LastErrorMessage)
        End If
      Case AccountingJournalTypeEnum.PowerOfficeGoApi
        Dim pog As New PowerOfficeGo()
        ' The value Connect returns is not checked here; whatever pog.Bearer holds afterwards is
        ' added.
        pog.Connect(setup.AccountingJournalUsername)
        dict.Add("x-altalio-accountingsystem", "PowerOfficeGo")
        dict.Add("x-altalio-accountingbearer", pog.Bearer)
      Case AccountingJournalTypeEnum.BusinessNXT
        ' AccountingJournalAgreementNo is read as the company number, the same value
        ' VouchersToDisk passes to SendToBusinessNXT.
        Dim bnxt As New BusinessNXT(CLng(setup.AccountingJournalAgreementNo))
        bnxt.Connect()
        dict.Add("x-altalio-accountingsystem", "BusinessNXT")
        dict.Add("x-altalio-accountingbearer", bnxt.Bearer)
      Case AccountingJournalTypeEnum.WS_Voucher
        ' No login happens for WS_Voucher; the stored username and password are returned as they
        ' are.
        dict.Add("x-altalio-accountingsystem", "VismaEnterprise")
        dict.Add("x-altalio-accountingusername", setup.AccountingJournalUsername)
        dict.Add("x-altalio-accountingpassword", setup.AccountingJournalPassword)
      Case AccountingJournalTypeEnum.VismaEAccounting
        Dim pog As New VismaEAccounting()
        Dim username As String = pog.Connect(setup.AccountingJournalUsername)
        If username Is Nothing Then Throw New WarningException("Kunne ikke koble til Visma EAccounting (" & pog.LastError & ")")
        If username = String.Empty Then
        Else
          Setup.UpdateAccountingJournalUsername(username)
        End If
        dict.Add("x-altalio-accountingsystem", "VismaEAccounting")
        dict.Add("x-altalio-accountingbearer", pog.Bearer)
      ' economic has an empty Case, so it returns an empty dictionary instead of reaching Case
      ' Else.
      Case AccountingJournalTypeEnum.economic
      Case Else
        Throw New WarningException(String.Format("Oppslag for {0} er ikke implementert", setup.AccountingJournalType))
    End Select
    Return dict
  End Function

  ''' <summary>
  ''' Set only by PostOrder when a post fails; PostOrder does not clear it on success, so read it
  ''' only after a False result.
  ''' </summary>
  Public Shared Property LastErrorMessage As String

  ''' <summary>
  ''' Posts one order to the invoicing service and returns True on success. On failure it stores a
  ''' message in LastErrorMessage and returns False. Journal types other than WS_Voucher throw a
  ''' WarningException.
  ''' </summary>
  Public Shared Function PostOrder(order As Order, principalNumber As Integer, commodityNumberHigh As Integer, commodityNumberMiddle As Integer, externalSystem As String, setup As Setup) As Boolean
    If Not Setup.SharedProVersion Then Throw New WarningException("Du trenger pro versjon av Galderel for å kunne sende ordre til annet system")
    If setup Is Nothing Then setup = New Setup
    Dim invoicingApiUri As Uri
    Dim webServiceUri As Uri
    Select Case setup.AccountingJournalType
      Case AccountingJournalTypeEnum.WS_Voucher
        ' AccountingJournalAgreementNo must hold an absolute URI for this type, and the Uri
        ' constructor throws on anything else.
        invoicingApiUri = New Uri(setup.AccountingJournalAgreementNo)
        ' Only the scheme and host of the configured URI are kept. Port -1 gives the scheme's
        ' default port, and the path is replaced with the order import path.
        webServiceUri = New UriBuilder(invoicingApiUri.Scheme, invoicingApiUri.Host, -1, "fakturering_ws/secure/orderimport/order").Uri

        Dim ws As New WS_Invoicing(webServiceUri.ToString, setup.AccountingJournalUsername, setup.AccountingJournalPassword, principalNumber, commodityNumberHigh, commodityNumberMiddle, externalSystem, 0, 0)
        If Not ws.PostOrder(order) Then
          ' Falls back to a fixed message when the service reports a failure without text, so
          ' LastErrorMessage is never left blank after a False result.
          If String.IsNullOrWhiteSpace(ws.LastErrorMessage) Then
            LastErrorMessage = "Postering av ordre feilet av ukjent grunn."
          Else
            LastErrorMessage = ws.LastErrorMessage
          End If
          Return False
        End If
        Return True
      Case Else
        Throw New WarningException(String.Format("Overføring av ordre til {0} er ikke implementert", setup.AccountingJournalType))
    End Select
  End Function

  ''' <summary>
  ''' Joins values with separator. Each value after the first has any separator in it replaced by a
  ''' space before it is appended, so {"a", "b;c"} with ';' gives "a;b c". An empty list gives
  ''' String.Empty.
  ''' </summary>
  Private Shared Function MakeFields(values As List(Of String), separator As Char) As String
    Dim Fields As String = String.Empty
    If values.Count > 0 Then
      Fields = values(0)
      For I As Integer = 1 To values.Count - 1
        Fields &= separator & values(I).Replace(separator, " ")
      Next
    End If
    Return Fields
  End Function

  ''' <summary>
  ''' Replaces every character of illegalChars, and the separator itself, with a space in each
  ''' value, then joins. For example, {"a;b", "c"} with ';' and no illegal characters gives "a b;c".
  ''' </summary>
  Private Shared Function MakeFields(values As List(Of String), separator As Char, illegalChars As String) As String
    Dim li As New List(Of String)
    For Each value As String In values
      li.Add(StripChars(value, illegalChars & separator))
    Next
    Return Join(li.ToArray, separator)
  End Function

  ''' <summary>
  ''' Nothing values become empty fields, so the field count matches the argument count: ';' with
  ''' "x", Nothing and "y;z" gives "x;;y z".
  ''' </summary>
  Private Shared Function MakeFields(Separator As Char, ParamArray values As String()) As String
    Dim Li As New List(Of String)
    For Each pValue As String In values
      If pValue Is Nothing Then
        Li.Add(String.Empty)
      Else
        Li.Add(pValue.Replace(Separator, " "))
      End If
    Next
    Return Join(Li.ToArray, Separator)
  End Function

  ''' <summary>
  ''' Each illegal character becomes a space rather than being removed, so the value keeps its
  ''' length; an empty illegalChars returns Value unchanged.
  ''' </summary>
  Private Shared Function StripChars(Value As String, illegalChars As String) As String
    Dim Tmp As String = Value
    For Each pChar As Char In illegalChars
      Tmp = Tmp.Replace(pChar, " ")
    Next
    Return Tmp
  End Function

  ''' <summary>
  ''' Passes every value, including the first, through QuoteField with the same separator and joins
  ''' the results; an empty list gives String.Empty.
  ''' </summary>
  Private Shared Function MakeCsv(values As List(Of String), separator As Char) As String
    Dim builder As New Text.StringBuilder
    If values.Count > 0 Then
      builder.Append(QuoteField(values(0), separator))
      For I As Integer = 1 To values.Count - 1
        builder.Append(separator & QuoteField(values(I), separator))
      Next
    End If
    Return builder.ToString
  End Function

End Class
