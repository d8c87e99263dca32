' Sends a two-line cash-sale journal through ElectronicVouchers.VouchersToDisk to each accounting
' target in AccountingJournalTypeEnum. The targets are served by the in-process IntegrationServer,
' which the class fixture starts once on port 8731 and stops after the last test. For each target,
' one test posts the journal and checks what the server recorded, and another removes an account,
' the cash book or API access and expects a WarningException with the server's message and nothing
' posted. The server keeps books per agreement number, token or key, and every test uses its own
' key, so entries from different tests never mix. The database connection is set per instance from
' the environment.
Imports System.ComponentModel
Imports System.IO
Imports PELLANOR
Imports Xunit

''' <summary>
''' The accounting integrations against their stand-ins in stubs/IntegrationServer, which this class
''' starts on 127.0.0.1:8731 (the address the web service settings point at). A journal goes
''' through ElectronicVouchers.VouchersToDisk as the journal run sends it: to 24SevenOffice, to
''' e-conomic's books (through the e-conomic SDK stand-in, stubs/Economic), and to the REST APIs of
''' Tripletex, PowerOffice Go, Visma eAccounting, Fiken and Uni Economy; the database is the SQL
''' Server stand-in (bash stubs/TdsServer/start.sh; TDS_SERVER, TDS_DATABASE, TDS_USER, TDS_PASSWORD).
''' </summary>
Public Class IntegrationTests
    Implements IClassFixture(Of IntegrationTests.Server)

    ''' <summary>The stand-in, started once for the tests of this class.</summary>
    Public Class Server
        Implements IDisposable
        ''' <summary>
        ''' The listener is started when xUnit constructs the fixture, before the first test of the
        ''' class runs. IClassFixture keeps this single instance for all the tests.
        ''' </summary>
        Public ReadOnly Listener As Net.HttpListener = IntegrationServer.Program.Start(8731)
        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' An unset variable and an empty one both fall back to the default.
    ''' </summary>
    Private Shared Function Setting(name As String, fallBack As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallBack, value)
    End Function

    Public Sub New()
        ' Database.CurrentDatabase is shared across classes, so every test instance sets it again.
        Database.CurrentDatabase = "Server=" & Setting("TDS_SERVER", "127.0.0.1") & ";Database=" & Setting("TDS_DATABASE", "ALTALIO") &
            ";User=" & Setting("TDS_USER", "sa") & ";Password=" & Setting("TDS_PASSWORD", "TdsStub.1")
    End Sub

    ''' <summary>A cash sale of amount as the cash journal books it: the till debited, sales credited.</summary>
    Private Shared Function CashSale(voucherNo As Integer, amount As Decimal) As List(Of DRANEVEX.Voucher)
        ' Both vouchers share the voucher number and date and their amounts cancel out (amount and
        ' -amount), so the journal balances. For 250 the till account 1920 gets 250 and sales
        ' account 3000 gets -250.
        Dim till As New DRANEVEX.Voucher(DRANEVEX.VoucherOriginEnum.CashJournal)
        till.VoucherNo = voucherNo
        till.VoucherDate = Date.Today
        till.Account = 1920
        till.Amount = amount
        till.Description = "Kontantsalg"
        Dim sales As New DRANEVEX.Voucher(DRANEVEX.VoucherOriginEnum.CashJournal)
        sales.VoucherNo = voucherNo
        sales.VoucherDate = Date.Today
        sales.Account = 3000
        sales.Amount = -amount
        sales.Description = "Kontantsalg"
        Return New List(Of DRANEVEX.Voucher) From {till, sales}
    End Function

    Private Shared Function SendTo24SevenOffice(vouchers As List(Of DRANEVEX.Voucher), journalNo As Integer, password As String) As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "24so_" & Guid.NewGuid().ToString("N") & ".txt")
        ' VouchersToDisk returns an array. Element 0 is used as the path of the receipt text file
        ' that the 24SevenOffice tests read back.
        Return DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.TFSevenOffice, journalNo, "kasse1", password, String.Empty, Nothing, Nothing)(0)
    End Function

    <Fact>
    Public Sub CashJournalIsSavedIn24SevenOffice()
        ' Environment.TickCount serves as the voucher number so that a rerun against the same
        ' server does not hit a number already sent. Journal number 7 and the password are passed
        ' straight through to the login.
        Dim receipt As String = SendTo24SevenOffice(CashSale(Environment.TickCount, 250D), 7, "hemmelig")
        ' The receipt is read as Windows-1252, the encoding it is written in, so the Norwegian
        ' text compares correctly.
        Dim text As String = File.ReadAllText(receipt, System.Text.Encoding.GetEncoding(1252))
        Assert.Contains("lagret i 24SevenOffice", text)
        ' The amount appears with two decimals and a point as separator, so 250D shows up as
        ' "debit 250.00".
        Assert.Contains("debit 250.00", text)
    End Sub

    <Fact>
    Public Sub JournalSentTwiceIsRefusedAsAlreadyThere()
        ' Offset by one from the neighbouring tests so that this voucher number differs from
        ' theirs even when they start within the same millisecond.
        Dim voucherNo As Integer = Environment.TickCount + 1
        SendTo24SevenOffice(CashSale(voucherNo, 99D), 8, "hemmelig")
        ' The second send repeats the voucher number and journal 8. It must be refused as a
        ' duplicate, and ThrowsAny also accepts exceptions derived from WarningException.
        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendTo24SevenOffice(CashSale(voucherNo, 99D), 8, "hemmelig"))
        Assert.Contains("eksisterer allerede", ex.Message)
    End Sub

    <Fact>
    Public Sub MissingPasswordIsRefusedAtLogin()
        ' An empty password must fail at login, before anything is posted.
        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendTo24SevenOffice(CashSale(Environment.TickCount + 2, 10D), 9, String.Empty))
        Assert.Contains("Feil brukernavn eller passord", ex.Message)
    End Sub

    Private Shared Function SendToEconomic(vouchers As List(Of DRANEVEX.Voucher), agreementNo As Integer) As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "economic_" & Guid.NewGuid().ToString("N") & ".txt")
        ' The agreement number travels as the string argument. The server picks the books it posts
        ' to by that value, so 4711 here reaches Books("4711").
        Return DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.economic, 3, "kasse1", "hemmelig", agreementNo.ToString(), Nothing, Nothing)(0)
    End Function

    Private Shared Function PostedAmount(books As IntegrationServer.Economic.AgreementBooks, account As String) As Decimal
        ' Single throws if the account has no posted line or more than one, so each account must
        ' get exactly one entry.
        Dim entry = books.Entries.Single(Function(e) e.Attribute("account").Value = account)
        ' The server stores amounts as invariant-culture text, so parsing them the same way reads
        ' "-120" correctly whatever the test machine's culture.
        Return Decimal.Parse(entry.Attribute("amount").Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub CashJournalIsPostedToTheEconomicCashBook()
        ' The cash book and both accounts must exist in agreement 4711 before sending. The sibling
        ' test leaves the cash book out of 4712 to get the refusal.
        Dim books = IntegrationServer.Economic.Books("4711")
        books.Add("cashbook", "1", "GaldeRel")
        books.Add("account", "1920", "Bank")
        books.Add("account", "3000", "Salg")

        Dim receipt As String = SendToEconomic(CashSale(Environment.TickCount, 120D), 4711)

        Assert.Contains("Data sendt til e-conomic", File.ReadAllText(receipt, System.Text.Encoding.GetEncoding(1252)))
        ' Two entries, one for each voucher in the sale: 120 on 1920 and -120 on 3000.
        Assert.Equal(2, books.Entries.Count)
        Assert.Equal(120D, PostedAmount(books, "1920"))
        Assert.Equal(-120D, PostedAmount(books, "3000"))
    End Sub

    <Fact>
    Public Sub EconomicWithoutTheCashBookIsRefusedAndNothingPosted()
        Dim books = IntegrationServer.Economic.Books("4712")
        books.Add("account", "1920", "Bank")
        books.Add("account", "3000", "Salg")

        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendToEconomic(CashSale(Environment.TickCount, 50D), 4712))
        Assert.Contains("Fant ikke kassekladden", ex.Message)
        ' The cash book is missing, so the send must fail before it posts anything. No entry may
        ' remain from a partial post.
        Assert.Empty(books.Entries)
    End Sub

    Private Shared Sub SendToTripletex(vouchers As List(Of DRANEVEX.Voucher), employeeToken As String)
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "tripletex_" & Guid.NewGuid().ToString("N") & ".txt")
        ' For this target the employee token goes in the user argument and the password is empty.
        ' The journal number is 5.
        DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.TripletexApi, 5, employeeToken, String.Empty, String.Empty, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub CashJournalIsPostedAsATripletexVoucher()
        ' Account 1500 is added alongside the till and sales accounts. The refusal test keeps 1500
        ' and 1920 and removes only 3000.
        Dim company = IntegrationServer.Tripletex.Company("ansatt-1")
        company.Add("account", "1500")
        company.Add("account", "1920")
        company.Add("account", "3000")

        SendToTripletex(CashSale(Environment.TickCount, 80D), "ansatt-1")

        Dim voucher = Assert.Single(company.Vouchers)
        ' The voucher description is built from the journal number passed in, so journal 5 gives
        ' text starting "Kassejournal 5 (B".
        Assert.StartsWith("Kassejournal 5 (B", CStr(voucher("description")))
        ' Both vouchers of the sale become postings on one voucher, not two separate vouchers.
        Assert.Equal(2, CType(voucher("postings"), Object()).Length)
    End Sub

    <Fact>
    Public Sub TripletexWithoutTheSalesAccountIsRefusedAndNothingPosted()
        Dim company = IntegrationServer.Tripletex.Company("ansatt-2")
        company.Add("account", "1500")
        company.Add("account", "1920")

        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendToTripletex(CashSale(Environment.TickCount, 30D), "ansatt-2"))
        Assert.Contains("Mangler konto 3000 i Tripletex", ex.Message)
        ' A missing sales account must stop the whole voucher, leaving the company without one.
        Assert.Empty(company.Vouchers)
    End Sub

    Private Shared Sub SendToPowerOfficeGo(vouchers As List(Of DRANEVEX.Voucher), clientKey As String)
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "pogo_" & Guid.NewGuid().ToString("N") & ".txt")
        ' The client key is passed as the user argument, and journal 6 shows up in the description
        ' checked below.
        DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.PowerOfficeGoApi, 6, clientKey, String.Empty, String.Empty, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub CashJournalIsPostedAsAPowerOfficeGoVoucher()
        Dim client = IntegrationServer.PowerOffice.Client("klient-1")
        client.Accounts.Add(1920, "Bank")
        client.Accounts.Add(3000, "Salg")

        SendToPowerOfficeGo(CashSale(Environment.TickCount, 70D), "klient-1")

        ' This target keeps its vouchers in a keyed collection, so the test checks Values and
        ' expects exactly one.
        Dim voucher = Assert.Single(client.Vouchers.Values)
        Assert.StartsWith("Kassejournal 6 (B", CStr(voucher("description")))
    End Sub

    <Fact>
    Public Sub PowerOfficeGoWithoutTheSalesAccountIsRefusedAndNothingPosted()
        Dim client = IntegrationServer.PowerOffice.Client("klient-2")
        client.Accounts.Add(1920, "Bank")

        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendToPowerOfficeGo(CashSale(Environment.TickCount, 20D), "klient-2"))
        Assert.Contains("Konto 3000 mangler i PowerOffice Go", ex.Message)
        ' No voucher may be created when account 3000 is missing.
        Assert.Empty(client.Vouchers)
    End Sub

    Private Shared Function SendToEAccounting(vouchers As List(Of DRANEVEX.Voucher), refreshToken As String) As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "eacc_" & Guid.NewGuid().ToString("N") & ".txt")
        ' The refresh token is passed in the user argument. Element 0 of the result is the receipt
        ' file checked below.
        Return DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.VismaEAccounting, 4, refreshToken, String.Empty, String.Empty, Nothing, Nothing)(0)
    End Function

    <Fact>
    Public Sub CashJournalIsPostedToVismaEAccounting()
        Dim company = IntegrationServer.EAccounting.Company("oppfrisk-1")
        company.Accounts.Add(1920, "Bank")
        company.Accounts.Add(3000, "Salg")

        Dim receipt As String = SendToEAccounting(CashSale(Environment.TickCount, 60D), "oppfrisk-1")

        Assert.Contains("sendt til eAccounting", File.ReadAllText(receipt, System.Text.Encoding.GetEncoding(1252)))
        Dim voucher = Assert.Single(company.Vouchers)
        ' The journal number 4 passed in appears in the voucher text.
        Assert.StartsWith("Kassejournal 4 (B", CStr(voucher("VoucherText")))
    End Sub

    <Fact>
    Public Sub VismaEAccountingWithoutTheSalesAccountIsRefusedAndNothingPosted()
        Dim company = IntegrationServer.EAccounting.Company("oppfrisk-2")
        company.Accounts.Add(1920, "Bank")

        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendToEAccounting(CashSale(Environment.TickCount, 40D), "oppfrisk-2"))
        Assert.Contains("Mangler konto 3000 i Visma eAccounting", ex.Message)
        Assert.Empty(company.Vouchers)
    End Sub

    Private Shared Sub SendToFiken(vouchers As List(Of DRANEVEX.Voucher), refreshToken As String)
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "fiken_" & Guid.NewGuid().ToString("N") & ".txt")
        ' Journal 2 and the refresh token are passed. Only the posted entry is checked, not a
        ' return value.
        DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.Fiken, 2, refreshToken, String.Empty, String.Empty, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub CashJournalIsPostedAsAFikenJournalEntry()
        Dim user = IntegrationServer.Fiken.User("fiken-1")
        user.Accounts.Add("1920")
        user.Accounts.Add("3000")

        SendToFiken(CashSale(Environment.TickCount, 90D), "fiken-1")

        ' One journal entry carrying both lines of the sale.
        Dim entry = Assert.Single(user.Entries)
        Assert.Equal(2, CType(entry("lines"), Object()).Length)
    End Sub

    <Fact>
    Public Sub FikenWithoutTheApiModuleIsRefusedAndNothingPosted()
        Dim user = IntegrationServer.Fiken.User("fiken-2")
        user.Accounts.Add("1920")
        user.Accounts.Add("3000")
        ' The accounts exist, so the refusal comes only from the user lacking API access.
        user.HasApiAccess = False

        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendToFiken(CashSale(Environment.TickCount, 15D), "fiken-2"))
        Assert.Contains("API-modulen er ikke aktivert", ex.Message)
        Assert.Empty(user.Entries)
    End Sub

    Private Shared Sub SendToUniEconomy(vouchers As List(Of DRANEVEX.Voucher), refreshToken As String)
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "uni_" & Guid.NewGuid().ToString("N") & ".txt")
        ' The refresh token is passed as the user argument, with journal number 1.
        DRANEVEX.ElectronicVouchers.VouchersToDisk(fileName, vouchers, DRANEVEX.AccountingJournalTypeEnum.UniMicroApi, 1, refreshToken, String.Empty, String.Empty, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub CashJournalIsPostedAsAUniEconomyJournalEntry()
        Dim user = IntegrationServer.UniMicro.User("uni-1")
        user.AddAccount(1920)
        user.AddAccount(3000)

        SendToUniEconomy(CashSale(Environment.TickCount, 45D), "uni-1")

        Dim entry = Assert.Single(user.Entries)
        ' The description must be exactly "Kassejournal 1", built from the journal number 1 passed
        ' by SendToUniEconomy.
        Assert.Equal("Kassejournal 1", CStr(entry("Description")))
    End Sub

    <Fact>
    Public Sub UniEconomyWithoutTheSalesAccountIsRefusedAndNothingPosted()
        Dim user = IntegrationServer.UniMicro.User("uni-2")
        user.AddAccount(1920)

        Dim ex = Assert.ThrowsAny(Of WarningException)(Sub() SendToUniEconomy(CashSale(Environment.TickCount, 25D), "uni-2"))
        Assert.Contains("Mangler konto 3000", ex.Message)
        ' Account 3000 is missing, so the entry must be refused as a whole.
        Assert.Empty(user.Entries)
    End Sub

End Class
