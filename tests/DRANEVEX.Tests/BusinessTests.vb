' Checks saving, loading, totals, stock, vouchers and number series of the business objects
' against a live database. Each test makes its own rows with fresh names, barcodes and
' organisation numbers, since data stays between runs, and asserts only on what it made or on
' relative numbers. xUnit builds a new instance per test, so the constructor sets
' Database.CurrentDatabase each time. NewOrder(count, price) saves a 25 % VAT group and an
' article, then NewOrder(articleNo, count) saves a seller and a buyer and adds one line, leaving
' the order unsaved so totals can be checked before Save.
Imports System.ComponentModel
Imports PELLANOR
Imports Xunit

''' <summary>
''' The business objects saved to and loaded from the database (db/004_dranevex.sql) through their
''' own Save and Fetch: an article with sizes and colours, a customer with addresses, an order with
''' its lines, totals and VAT, and the vouchers of a sale. The database is the SQL Server stand-in
''' (bash stubs/TdsServer/start.sh; TDS_SERVER, TDS_DATABASE, TDS_USER, TDS_PASSWORD).
''' </summary>
Public Class BusinessTests
    Private Shared Function Setting(name As String, fallBack As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        ' An unset or empty variable falls back to the default, so the tests run without any
        ' configuration.
        Return If(String.IsNullOrEmpty(value), fallBack, value)
    End Function

    Public Sub New()
        ' The connection string is built from the four settings for server, database, user and
        ' password.
        Database.CurrentDatabase = "Server=" & Setting("TDS_SERVER", "127.0.0.1") & ";Database=" & Setting("TDS_DATABASE", "ALTALIO") &
            ";User=" & Setting("TDS_USER", "sa") & ";Password=" & Setting("TDS_PASSWORD", "TdsStub.1")
    End Sub

    ''' <summary>A name no earlier run has used, as names and numbers are kept between runs.</summary>
    Private Shared Function Unique(prefix As String) As String
        ' "N" gives 32 hex digits without dashes; ten of them keep names short while a repeat
        ' across runs stays unlikely.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A saved main group liable to 25 % VAT: sales on 3000, VAT on 2700, free sales on 3100.</summary>
    Private Shared Function SalesGroup() As DRANEVEX.PostingGroup
        ' A new VAT row is saved on every call, so each group has its own.
        Dim vat As New DRANEVEX.Vat
        vat.Name = "Høy sats"
        vat.Percentage = 25
        vat.AccountSale = 2700
        vat.Save()
        Dim group As New DRANEVEX.PostingGroup
        group.Name = Unique("Salg ")
        group.VatTax = True
        ' The group refers to the VAT by the ID that Save just gave it; the order tests below
        ' depend on this 25 % rate for their net and VAT figures.
        group.Vat1.ID = vat.ID
        group.Account = 3000
        group.FreeAccount = 3100
        group.Save()
        Return group
    End Function

    Private Shared Function NewArticle(group As DRANEVEX.PostingGroup, salesPrice As Decimal) As DRANEVEX.Article
        Dim a As New DRANEVEX.Article
        a.ArticleNo = Unique("A")
        a.Name = "Genser"
        a.PostingGroup.ID = group.ID
        a.SalesPrice = salesPrice
        Return a
    End Function

    Private Shared Function NewCustomer(name As String) As DRANEVEX.Customer
        Dim c As New DRANEVEX.Customer(name)
        c.AutoNewNo = True
        Return c
    End Function

    ''' <summary>An order (not saved) of count pieces of a new article sold at grossPrice, for a new customer.</summary>
    Private Shared Function NewOrder(count As Decimal, grossPrice As Decimal, Optional stockControl As Boolean = False) As DRANEVEX.Order
        Dim article = NewArticle(SalesGroup(), grossPrice)
        ' Set before Save so the stored article carries it; only the stock test passes True.
        article.StockControl = stockControl
        article.Save()
        Return NewOrder(article.ArticleNo, count)
    End Function

    ''' <summary>An order (not saved) for a new customer, with a line of count pieces of the article number or barcode given.</summary>
    Private Shared Function NewOrder(articleNo As String, count As Decimal) As DRANEVEX.Order
        Dim seller As New DRANEVEX.Employee("Selger")
        seller.CanChangePrice = True
        seller.Save()
        Dim buyer = NewCustomer("Kjøper AS")
        buyer.Save()
        Dim o As New DRANEVEX.Order
        o.Customer.ID = buyer.ID
        o.Employee.ID = seller.ID
        ' The line is found by article number or barcode; an unknown one throws WarningException,
        ' as the refusal test shows.
        o.AddOrderLine(articleNo, count, seller.ID)
        Return o
    End Function

    <Fact>
    Public Sub ArticleWithSizesAndColoursIsSavedAndLoaded()
        Dim small As New DRANEVEX.Size With {.Name = "S"}
        small.Save()
        Dim large As New DRANEVEX.Size With {.Name = "L"}
        large.Save()
        Dim red As New DRANEVEX.ALTALIOColor With {.Name = "Rød"}
        red.Save()
        Dim a = NewArticle(SalesGroup(), 399)
        a.UseSizeColor = True
        For Each s In {small, large}
            Dim sc = a.SizeColors.AddNew()
            sc.Size.ID = s.ID
            sc.Color.ID = red.ID
            sc.SupplierArtNo = "LEV-" & s.Name
        Next
        a.Save()

        ' Loaded by article number, so the assertions see what the database holds rather than the
        ' object just saved.
        Dim loaded As New DRANEVEX.Article(a.ArticleNo)
        Assert.Equal(a.ID, loaded.ID)
        Assert.True(loaded.UseSizeColor)
        Assert.Equal(399D, loaded.SalesPrice)
        ' Sorted first, since the loaded sizes may come back in any order.
        Assert.Equal({"L", "S"}, loaded.SizeColors.Select(Function(sc) sc.Size.Name).OrderBy(Function(n) n).ToArray())
        Assert.All(loaded.SizeColors, Sub(sc) Assert.Equal("Rød", sc.Color.Name))
        Assert.Equal("LEV-S", loaded.SizeColors.Single(Function(sc) sc.Size.ID = small.ID).SupplierArtNo)
    End Sub

    ''' <summary>A valid EAN-13 in the shop's own range (20), not used before.</summary>
    Private Shared Function NewEan() As String
        ' "20", nine random digits and a fixed "0" make the twelve data digits, and the check
        ' digit goes after them.
        Dim digits = "20" & New Random().Next(0, 1000000000).ToString("D9") & "0"
        Dim sum = 0
        For i = 0 To 11
            ' Digits weigh 1 and 3 in turn from the left: for "200000000000" the sum is 2, so the
            ' check digit is (10 - 2) Mod 10 = 8.
            sum += (AscW(digits(i)) - 48) * If(i Mod 2 = 0, 1, 3)
        Next
        ' The outer Mod makes a sum ending in 0 give 0 rather than 10.
        Return digits & ((10 - sum Mod 10) Mod 10).ToString()
    End Function

    <Fact>
    Public Sub ScannedBarcodeOfASizeSellsThatSize()
        Dim size As New DRANEVEX.Size With {.Name = "XL"}
        size.Save()
        Dim a = NewArticle(SalesGroup(), 200)
        a.UseSizeColor = True
        Dim sc = a.SizeColors.AddNew()
        sc.Size.ID = size.ID
        Dim ean = NewEan()
        sc.EanNoString = ean
        a.Save()

        ' The barcode is passed where an article number goes; the line must get both the article
        ' and its size row, at the price of 200.
        Dim o = NewOrder(ean, 1)
        Assert.Equal(a.ID, o.OrderLines(0).Article.ID)
        Assert.Equal(sc.ID, o.OrderLines(0).SizeColor.ID)
        Assert.Equal(200D, o.Amount)
    End Sub

    <Fact>
    Public Sub ArticleWithoutNameOrMainGroupIsRefused()
        Dim a As New DRANEVEX.Article
        a.ArticleNo = Unique("A")
        Assert.False(a.IsValid)
        Assert.Throws(Of WarningException)(Sub() a.Save())
        ' An ID still 0 shows that nothing was written.
        Assert.Equal(0, a.ID)
    End Sub

    <Fact>
    Public Sub CustomerWithAddressesIsSavedNumberedAndLoaded()
        Dim c = NewCustomer("Kunde AS")
        c.MailingAddress = "Postboks 12"
        c.MailingZip = "0101"
        c.MailingCity = "Oslo"
        c.VisitingAddress = "Storgata 1"
        c.VisitingZip = "0155"
        c.VisitingCity = "Oslo"
        c.Save()
        Dim next_ = NewCustomer("Neste AS")
        ' A second numbered customer shows that AutoNewNo hands out rising numbers.
        next_.Save()

        Assert.True(c.CustomerNo > 0)
        Assert.True(next_.CustomerNo > c.CustomerNo)
        Dim loaded As New DRANEVEX.Customer(c.ID)
        Assert.Equal("Kunde AS", loaded.Name)
        Assert.Equal(c.CustomerNo, loaded.CustomerNo)
        Assert.Equal({"Postboks 12", "0101", "Oslo"}, {loaded.MailingAddress, loaded.MailingZip, loaded.MailingCity})
        Assert.Equal({"Storgata 1", "0155", "Oslo"}, {loaded.VisitingAddress, loaded.VisitingZip, loaded.VisitingCity})

        ' A second change saved over the first: the row version read back lets it through.
        loaded.Name = "Kunde ASA"
        loaded.Save()
        Assert.Equal("Kunde ASA", New DRANEVEX.Customer(c.ID).Name)
    End Sub

    <Fact>
    Public Sub OrganisationNumberIsFoundAgainWhateverItsSpacingButNotOnTheSameCustomer()
        ' Random.Next excludes its upper bound, so this is a nine-digit number from 800000000 to
        ' 999999998.
        Dim digits = New Random().Next(800000000, 999999999).ToString()
        Dim c = NewCustomer("Org AS")
        ' The number is stored with a prefix, spaces and a suffix but searched by the bare digits,
        ' so the match must ignore them.
        c.CompanyNo = "NO " & digits.Substring(0, 3) & " " & digits.Substring(3, 3) & " " & digits.Substring(6) & " MVA"
        c.Save()
        Assert.Equal(c.CustomerNo, DRANEVEX.Customer.CheckDuplicateField(2, digits, 0))
        ' With the customer's own ID as the last argument the test expects 0, since the same
        ' number on that customer does not count as a duplicate.
        Assert.Equal(0, DRANEVEX.Customer.CheckDuplicateField(2, digits, c.ID))
    End Sub

    <Fact>
    Public Sub CustomerWantingEhfWithoutOrganisationNumberIsRefused()
        Dim c = NewCustomer("EHF-kunde AS")
        c.CompanyNo = "123"
        c.EHFInvoice = True
        ' Three digits are refused for EHF, while the nine-digit number with spaces is accepted.
        Assert.Throws(Of WarningException)(Sub() c.Save())
        Assert.Equal(0, c.ID)
        c.CompanyNo = "987 654 321"
        c.Save()
        Assert.True(c.ID > 0)
    End Sub

    <Fact>
    Public Sub OrderWithLinesIsSavedWithItsTotalsAndVat()
        Dim o = NewOrder(3, 100)
        Assert.Equal(300D, o.Amount)
        ' 300 gross at 25 % VAT gives 300 / 1.25 = 240 net, leaving 60 VAT.
        Assert.Equal(240D, o.NetAmount)
        Assert.Equal(60D, o.VatAmount)
        o.Save()

        Dim loaded As New DRANEVEX.Order(o.ID)
        Assert.Equal(o.Customer.ID, loaded.Customer.ID)
        Assert.Single(loaded.OrderLines)
        Assert.Equal(3D, loaded.OrderLines(0).Count)
        Assert.Equal(25D, loaded.OrderLines(0).VatPercentage)
        Assert.Equal({300D, 240D, 60D}, {loaded.Amount, loaded.NetAmount, loaded.VatAmount})
    End Sub

    <Fact>
    Public Sub CashSaleIsSavedWithItsPayments()
        Dim o = NewOrder(2, 50)
        o.SetOrderType(DRANEVEX.OrderType.Cash)
        ' 60 in cash and 40 by card together pay the 2 × 50 = 100 of the order.
        o.CashPayments.Add(New DRANEVEX.CashPayment(DRANEVEX.PaymentTypeEnum.Cash, 60, o))
        o.CashPayments.Add(New DRANEVEX.CashPayment(DRANEVEX.PaymentTypeEnum.BankCard, 40, o))
        o.Save()

        Dim loaded As New DRANEVEX.Order(o.ID)
        Assert.Equal(DRANEVEX.OrderType.Cash, loaded.OrderType)
        Assert.Equal(100D, loaded.CashPayments.Sum(Function(p) p.Amount))
        Assert.Equal(60D, loaded.CashPayments.Single(Function(p) p.CashPaymentType = DRANEVEX.PaymentTypeEnum.Cash).Amount)
    End Sub

    <Fact>
    Public Sub OpenOrderReservesAndInvoicedOrderTakesFromStock()
        Dim o = NewOrder(3, 100, True)
        o.Save()
        Dim id = o.OrderLines(0).Article.ID
        Dim reserved As New DRANEVEX.Article(id)
        ' An open order reserves: stock stays 0 and 3 are on order, so 0 - 3 = -3 are available.
        Assert.Equal({0D, 3D, -3D}, {reserved.Stock, reserved.OrderCount, reserved.AvailableStock})

        o.SetOrderType(DRANEVEX.OrderType.Credit)
        ' Credit type with an invoice number turns the reservation into a sale: stock drops to -3
        ' and nothing remains on order.
        o.SetInvoiceNo(1)
        o.Save()
        Dim sold As New DRANEVEX.Article(id)
        Assert.Equal({-3D, 0D, -3D}, {sold.Stock, sold.OrderCount, sold.AvailableStock})
    End Sub

    <Fact>
    Public Sub LineVatIsGrossLessNetRoundedToTheCent()
        ' 9.99 with 25 % VAT: net 7.992 rounds to 7.99, so the VAT is 2.00.
        Dim o = NewOrder(1, 9.99D)
        Assert.Equal(7.99D, o.NetAmount)
        Assert.Equal(2D, o.VatAmount)
        ' Seven of them: 69.93 gross, 55.944 net rounds to 55.94, VAT 13.99.
        o.OrderLines(0).Count = 7
        Assert.Equal({69.93D, 55.94D, 13.99D}, {o.Amount, o.NetAmount, o.VatAmount})
    End Sub

    <Fact>
    Public Sub OrderIsRefusedForBlockedCustomerWithoutLinesOrForUnknownArticle()
        Dim o = NewOrder(1, 50)
        Assert.Throws(Of WarningException)(Sub() o.AddOrderLine(Unique("Finnes ikke "), 1))

        ' A passive customer blocks saving even with a valid line.
        o.Customer.Status = ActivePassivEnum.Passive
        o.Customer.Save()
        Assert.Throws(Of WarningException)(Sub() o.Save())
        Assert.Equal(0, o.ID)

        o.Customer.Status = ActivePassivEnum.Active
        ' Active again but with no lines left, the order is refused as well.
        o.OrderLines.RemoveAt(0)
        Assert.Throws(Of WarningException)(Sub() o.Save())
        Assert.Equal(0, o.ID)
    End Sub

    <Fact>
    Public Sub SaleIsBookedAsSalesAndVatVouchers()
        Dim o = NewOrder(2, 125)
        o.Save()
        Dim vouchers As New List(Of DRANEVEX.Voucher)
        For Each ol As DRANEVEX.OrderLine In o.OrderLines
            ' Each line adds its vouchers to the shared list, numbered 17.
            DRANEVEX.Voucher.CalculateVouchersFromOrderLines(ol, o, 17, Date.Today, vouchers, "Salg", 3090, DRANEVEX.VoucherOriginEnum.CashJournal)
        Next

        Dim sales = vouchers.Single(Function(v) v.Account = 3000)
        ' 2 × 125 = 250 gross, so 200 net goes to sales account 3000 and 50 to VAT account 2700,
        ' both as negative amounts.
        Assert.Equal(-200D, sales.Amount)
        Assert.Equal(-50D, sales.VatAmount)
        Assert.Equal(25D, sales.VatPercentage)
        Assert.Equal(-50D, vouchers.Single(Function(v) v.Account = 2700).Amount)
        Assert.All(vouchers, Sub(v) Assert.Equal(17, v.VoucherNo))
    End Sub

    <Fact>
    Public Sub VouchersWithTheSameKeyAreMergedAndNeedAnAccount()
        Dim vouchers As New List(Of DRANEVEX.Voucher)
        ' Three vouchers with the same number, date and account come out as one: -100 + -25.5 + 0
        ' = -125.5.
        For Each amount In {-100D, -25.5D, 0D}
            Dim v As New DRANEVEX.Voucher(DRANEVEX.VoucherOriginEnum.CashJournal)
            v.VoucherNo = 1
            v.VoucherDate = Date.Today
            v.Account = 3000
            v.Amount = amount
            DRANEVEX.Voucher.AddVoucher(v, vouchers)
        Next
        Assert.Equal(-125.5D, vouchers.Single().Amount)

        Dim noAccount As New DRANEVEX.Voucher(DRANEVEX.VoucherOriginEnum.CashJournal)
        noAccount.Amount = 10
        ' AddVoucher refuses a voucher whose account is left unset.
        Assert.Throws(Of WarningException)(Sub() DRANEVEX.Voucher.AddVoucher(noAccount, vouchers))
    End Sub

    <Fact>
    Public Sub NumberSeriesHandsOutEachNumberOnceAndReusesReleasedOnes()
        ' The series lives in the database, so only the steps between numbers are asserted, not
        ' their values.
        Dim first = DRANEVEX.Setup.GetNextWebJournalNo()
        Dim second = DRANEVEX.Setup.GetNextWebJournalNo()
        Assert.True(first > 0)
        Assert.Equal(first + 1, second)
        ' The last number given goes back to the series, an earlier one to the free numbers.
        DRANEVEX.Setup.ReleaseWebJournalNo(second)
        ' With first 41 and second 42, for instance, releasing 42 gives 42 again and releasing 41
        ' gives 41, and the series then goes on at 43.
        Assert.Equal(second, DRANEVEX.Setup.GetNextWebJournalNo())
        DRANEVEX.Setup.ReleaseWebJournalNo(first)
        Assert.Equal(first, DRANEVEX.Setup.GetNextWebJournalNo())
        Assert.Equal(second + 1, DRANEVEX.Setup.GetNextWebJournalNo())
    End Sub

    <Fact>
    Public Sub VatRateIsTheExactOrElseTheClosestAndMustBePositive()
        Dim rates = {25D, 15D, 12D}.Select(Function(p) New DRANEVEX.Vat With {.Name = p & " %", .Percentage = p, .AccountSale = 2700}).ToList()
        Assert.Equal(15D, DRANEVEX.PostingGroup.GetClosestVat(rates, 15).Percentage)
        ' 11.11 is 0.89 from 12 and 3.89 from 15, so 12 wins; 30 falls back to 25, the nearest.
        Assert.Equal(12D, DRANEVEX.PostingGroup.GetClosestVat(rates, 11.11D).Percentage)
        Assert.Equal(25D, DRANEVEX.PostingGroup.GetClosestVat(rates, 30).Percentage)
        ' An empty list gives Nothing.
        Assert.Null(DRANEVEX.PostingGroup.GetClosestVat(New List(Of DRANEVEX.Vat), 25))

        Dim zero As New DRANEVEX.Vat With {.Name = "Null", .Percentage = 0, .AccountSale = 2700}
        ' A zero rate fails IsValid, and Save refuses it with WarningException.
        Assert.False(zero.IsValid)
        Assert.Throws(Of WarningException)(Sub() zero.Save())
    End Sub
End Class
