' Integration tests that start the till's network services on real ports against a database and
' check their answers. ServiceData is built once for the "services" collection and writes the
' waiter, article and parked order that every test class reads. Each test class points the
' database at the same connection before its facts run. Each fact starts a listener and stops it
' in a Finally block, so a failed assertion still frees the port for the next fact.
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' A waiter, an article of a main group with 25 % VAT and a parked order for a table (its number is the order's Reference, as
''' the waiter protocol and PayOnSite read it), written through DRANEVEX as the waiter protocol
''' writes them; the till's menu page "Pizza" for the hand-held (GroupID 21).
''' </summary>
Public Class ServiceData
    Public ReadOnly EmployeeId As Integer
    Public ReadOnly OrderId As Integer
    ''' <summary>
    ''' A field initializer, so it runs before the constructor body and the group name, article
    ''' number and order reference all carry it; the range 7000000 to 7999999 keeps each run's rows
    ''' apart from earlier runs in the same database.
    ''' </summary>
    Public ReadOnly Table As String = (7000000 + New Random().Next(1000000)).ToString()

    ''' <summary>
    ''' Runs once per collection through ICollectionFixture, so every test class gets the same
    ''' employee and order ids.
    ''' </summary>
    Public Sub New()
        ' The services' My.Settings start as on a new machine: Mono keeps user settings under
        ' XDG_DATA_HOME, and a Save there writes the settings left at their defaults as empty values.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName)
        ' Must be set before any DRANEVEX object is created, since they all read and write through
        ' this connection.
        PELLANOR.Database.CurrentDatabase = ConnectionString
        Dim setup As New DRANEVEX.Setup
        Dim waiter As New DRANEVEX.Employee
        waiter.Name = "Test waiter"
        waiter.EmploymentStatus = DRANEVEX.EmploymentStatusEnum.Active
        waiter.Save()
        EmployeeId = waiter.ID
        Dim vat As New DRANEVEX.Vat
        vat.Name = "Høy sats"
        vat.Percentage = 25
        ' The sales account for this rate; the posting group points at this rate through its ID
        ' after the Save below has assigned one.
        vat.AccountSale = 2700
        vat.Save()
        Dim group As New DRANEVEX.PostingGroup
        group.Name = "Mat " & Table
        group.VatTax = True
        group.Vat1.ID = vat.ID
        group.Account = 3000
        group.FreeAccount = 3100
        group.Save()
        Dim article As New DRANEVEX.Article
        article.ArticleNo = "T" & Table
        article.PostingGroup.ID = group.ID
        article.Name = "Pizza Margherita"
        article.SalesPrice = 125D
        article.Save()
        ' Two lines of 125 make an order total of 250, which PayOnSite reports as 25000 and the
        ' Nets Pay request sends as its Amount.
        Dim order As New DRANEVEX.Order
        order.Customer.CustomerNo = setup.CashCustomer
        order.Employee.ID = EmployeeId
        order.Reference = Table
        Dim line = order.OrderLines.AddNew
        line.ArticleNo = article.ArticleNo
        line.Count = 2
        ' Fails with the order's own error text, not at Save, if the article or customer set above
        ' is rejected.
        Assert.True(order.IsValid, order.Error)
        order.Save()
        OrderId = order.ID
        ' Guarded by "if not exists", so repeated runs against one database leave a single "Pizza"
        ' entry; the hand-held test looks for this text under menu group Id 1.
        Scalar("if not exists (select * from Favourites where GroupID=21 and Page=1 and Position=0) insert into Favourites (GroupID, Page, Line, Position, Text) values (21, 1, 0, 0, @p0)", "Pizza")
    End Sub
End Class

<CollectionDefinition("services")>
Public Class ServicesCollection
    Implements ICollectionFixture(Of ServiceData)
End Class

''' <summary>
''' Nets, the payment terminal's side (port 8777), of both services. The licence's ALTALIO Service
''' flag is not set in the database, so each request kind stops at the licence check, answered.
''' </summary>
<Collection("services")>
Public Class NetsTests
    Private ReadOnly mData As ServiceData

    Public Sub New(data As ServiceData)
        mData = data
        ' Set again because xUnit builds each test class separately from the fixture.
        PELLANOR.Database.CurrentDatabase = ConnectionString
    End Sub

    Private Shared Function Checks(table As String) As String
        ' Searches by table number, which ServiceData stored as the order's Reference.
        Return "<Message ID=""Checks"" Direction=""Request""><Data SearchOrder=""TableNumber""><User Table=""" & table & """/></Data></Message>"
    End Function

    ''' <summary>
    ''' Result "1" with the Norwegian licence text is the refusal; the echoed ID shows which request
    ''' kind was answered.
    ''' </summary>
    Private Shared Sub AssertLicenceRefused(answer As XmlDocument, id As String)
        Assert.Equal(id, answer.DocumentElement.GetAttribute("ID"))
        Assert.Equal("Response", answer.DocumentElement.GetAttribute("Direction"))
        Dim status = answer.DocumentElement.Item("Status")
        Assert.Equal("1", status.GetAttribute("Result"))
        Assert.Contains("lisensen din", status.GetAttribute("Text"))
    End Sub

    <Fact>
    Public Sub BelneTroNetsAnswersEachRequestKindWithTheLicenceRefusal()
        Dim nets As New Global.BelneTro.Nets
        nets.Listen()
        Try
            AssertLicenceRefused(NetsRequest(Checks(mData.Table)), "Checks")
            ' Lock, Pay and Receipt name the check by the order's ID, not by table.
            AssertLicenceRefused(NetsRequest("<Message ID=""Lock""><Data><Check ChkID=""" & mData.OrderId & """/></Data></Message>"), "Lock")
            AssertLicenceRefused(NetsRequest("<Message ID=""Pay""><Data><Check ChkID=""" & mData.OrderId & """ Amount=""25000"" Tip=""0"" Total=""25000"" IssuerID=""201""/></Data></Message>"), "Pay")
            AssertLicenceRefused(NetsRequest("<Message ID=""Receipt""><Data><Check ChkID=""" & mData.OrderId & """/></Data></Message>"), "Receipt")
        Finally
            nets.EndListen()
        End Try
    End Sub

    <Fact>
    Public Sub ALTALIOServiceNetsAnswersWithTheLicenceRefusal()
        Dim nets As New Global.ALTALIOService.Nets
        nets.Listen()
        Try
            AssertLicenceRefused(NetsRequest(Checks(mData.Table)), "Checks")
        Finally
            nets.EndListen()
        End Try
    End Sub
End Class

''' <summary>The waiter protocol of BelneTro (WaiterService) and ALTALIOService (Altalio).</summary>
<Collection("services")>
Public Class WaiterTests
    Private ReadOnly mData As ServiceData

    Public Sub New(data As ServiceData)
        mData = data
        PELLANOR.Database.CurrentDatabase = ConnectionString
    End Sub

    ''' <summary>The services' LocalizedStrings (the waiter's answers in the neutral language).</summary>
    Private Shared Function Text(name As String) As String
        ' The resources are read from the BelneTro assembly, so expected texts follow the
        ' resources, not literals in the test.
        Return New Resources.ResourceManager("ALTALIOService.LocalizedStrings", GetType(Global.BelneTro.WaiterService).Assembly).GetString(name)
    End Function

    Private Function Login(port As Integer, employeeId As Integer, ByRef result As Byte) As String
        Dim request As New Global.BelneTro.WaiterService.Login
        request.ID = employeeId
        request.Locale = "nb-NO"
        request.Version = "1.0"
        ' The waiter protocol takes a request kind (50 here for login, 10 for an order, 3 for menu
        ' groups) and returns the answer text with a result byte through ByRef.
        Return WaiterRequest(port, 50, 4711, ToXml(request), result)
    End Function

    <Fact>
    Public Sub WaiterLogsInBehindTheLicenceAndAnOrderWithoutLoginIsRefused()
        Dim waiter As New Global.BelneTro.WaiterService
        waiter.Listen()
        Try
            Dim port = ListenerPort(waiter)
            Dim result As Byte
            Assert.Equal(Text("Missing_ALTALIOService_licence"), Login(port, mData.EmployeeId, result))
            Assert.Equal(1, result)
            Dim order As New Global.BelneTro.WaiterService.Order
            order.EmployeeId = mData.EmployeeId
            ' The " new" suffix keeps this reference apart from the fixture's order, so the count
            ' below only sees rows written by this request.
            order.Reference = mData.Table & " new"
            order.OrderLines = New List(Of Global.BelneTro.WaiterService.OrderLine)
            ' Sent without a prior successful login, since the login above was refused.
            Dim answer = WaiterRequest(port, 10, 4711, ToXml(order), result)
            ' Result 2 marks a request refused for want of a login, distinct from the 1 of a
            ' failed login.
            Assert.Equal(2, result)
            Assert.Equal(Text("User_not_logged_in"), answer)
            Assert.Equal(0, CInt(Scalar("select count(*) from Orders where Reference=@p0", order.Reference)))
        Finally
            waiter.EndListen()
        End Try
    End Sub

    <Fact>
    Public Sub UnknownWaiterIsNotFound()
        Dim waiter As New Global.BelneTro.WaiterService
        waiter.Listen()
        Try
            Dim result As Byte
            ' 987654 is taken to match no employee, so the check runs ahead of the licence
            ' refusal.
            Assert.Equal(Text("Employee_not_found"), Login(ListenerPort(waiter), 987654, result))
            Assert.Equal(1, result)
        Finally
            waiter.EndListen()
        End Try
    End Sub

    <Fact>
    Public Sub HandHeldGetsItsMenuGroupsFromTheTillsFavourites()
        Dim altalio As New Global.ALTALIOService.Altalio
        altalio.Listen()
        Try
            Dim result As Byte
            Dim answer As New XmlDocument
            ' Menu groups take no request body; result 0 means the answer is XML.
            answer.LoadXml(WaiterRequest(ListenerPort(altalio), 3, 4711, String.Empty, result))
            Assert.Equal(0, result)
            Assert.Contains("Pizza", answer.SelectNodes("/ArrayOfMenuGroup/MenuGroup[Id='1']/Name").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Finally
            altalio.EndListen()
        End Try
    End Sub
End Class

''' <summary>PayOnSite: the terminal's HTTP requests, each answer signed with the shared key.</summary>
<Collection("services")>
Public Class PayOnSiteTests
    Private Const Port As Integer = 18080
    Private Const Key As String = "test-key"
    Private ReadOnly mData As ServiceData

    Public Sub New(data As ServiceData)
        mData = data
        PELLANOR.Database.CurrentDatabase = ConnectionString
    End Sub

    ''' <summary>
    ''' Starts and stops a listener around each request on the fixed port, so every call is
    ''' self-contained and the port is free for the next Serve.
    ''' </summary>
    Private Function Serve(path As String, request As JObject) As JObject
        Dim pos As New Global.BelneTro.PayOnSite
        pos.Listen(Port, Key)
        Try
            Return JObject.Parse(PostJson(Port, path, request.ToString()))
        Finally
            pos.EndListen()
        End Try
    End Function

    <Fact>
    Public Sub CheckOfATableIsFoundPaidAndItsReceiptWritten()
        Dim check = Serve("/Get", New JObject From {{"TerminalId", "T1"}, {"MerchantId", "M1"}, {"Reference", mData.Table}})
        Assert.Equal("OK", CStr(check("Result")))
        Assert.Equal(mData.OrderId, CInt(check("OrderId")))
        Assert.Equal(25000, CInt(check("TotalAmount")))
        ' The signed text joins Result, OrderId, OperationId and RemainingAmount in that order;
        ' SHA-1 of key plus that text must match Hash.
        Dim signed = "OK" & check("OrderId").ToString() & CStr(check("OperationId")) & check("RemainingAmount").ToString()
        Assert.Equal(Sha1Hex(Key & signed), CStr(check("Hash")))
        ' Shows that the key enters the hash, not only the answer fields.
        Assert.NotEqual(Sha1Hex("wrong-key" & signed), CStr(check("Hash")))

        ' OperationId from the Get answer is passed back, and 25000 pays the full total, so
        ' RemainingAmount drops to 0.
        Dim paid = Serve("/Pay", New JObject From {{"TerminalId", "T1"}, {"MerchantId", "M1"}, {"TerminalOperationId", "op-1"},
            {"OrderId", mData.OrderId}, {"OperationId", check("OperationId")}, {"PaymentMethod", "cash"}, {"PaymentAmount", 25000}})
        Assert.Equal("OK", CStr(paid("Result")))
        Assert.Equal(0, CInt(paid("RemainingAmount")))
        Assert.Contains("Pizza Margherita", CStr(paid("ReceiptData")))
        ' Reloaded from the database to prove the payment was written: the order turns into a cash
        ' order with 250 in cash payments.
        Dim order As New DRANEVEX.Order(mData.OrderId)
        Assert.Equal(DRANEVEX.OrderType.Cash, order.OrderType)
        Assert.Equal(250D, order.CashPayments.Sum(Function(p) p.Amount))
    End Sub

    <Fact>
    Public Sub UnknownTableAndCheckNumberAreNotFound()
        ' 987654321 lies outside the fixture's table range, and the Pay request names an order id
        ' with no row, so both give ORDER_NOT_FOUND.
        Assert.Equal("ORDER_NOT_FOUND", CStr(Serve("/Get", New JObject From {{"TerminalId", "T1"}, {"Reference", 987654321}})("Result")))
        Assert.Equal("ORDER_NOT_FOUND", CStr(Serve("/Pay", New JObject From {{"TerminalId", "T1"}, {"TerminalOperationId", "op-2"}, {"OrderId", 987654}, {"PaymentMethod", "cash"}})("Result")))
    End Sub
End Class
