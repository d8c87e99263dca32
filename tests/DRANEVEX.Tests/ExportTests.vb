' Writes the yearly SAF-T cash-register file and a locally saved EHF invoice from objects stored
' in the database, then reads each file back with the same XmlSerializer types and checks key
' fields. The constructor points the shared Database.CurrentDatabase at the server named by the
' environment and creates an empty folder for this instance. Dispose deletes that folder with
' everything in it, so each test finds only its own output. OrderFor supplies a saved customer and
' an invoiced order, and LocalPrinting sends EHF output into the test's folder.
Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization
Imports PELLANOR
Imports Xunit

''' <summary>
''' The file exports: the yearly SAF-T cash register file (SignatureLog.MakeFile) and the EHF invoice
''' (UBL.WriteEhf saving locally), each written from the program's own objects and read back with
''' the same serializer types. The database is the SQL Server stand-in (bash stubs/TdsServer/start.sh;
''' TDS_SERVER, TDS_DATABASE, TDS_USER, TDS_PASSWORD).
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own
    ''' GUID-named folder and tests running side by side never see each other's files.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "ExportTests_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' An unset variable and one set to an empty string both give fallBack.
    ''' </summary>
    Private Shared Function Setting(name As String, fallBack As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallBack, value)
    End Function

    Public Sub New()
        ' CurrentDatabase is assigned through the type, not an instance, so it is shared state.
        ' Each test sets it again before touching any database-backed object.
        Database.CurrentDatabase = "Server=" & Setting("TDS_SERVER", "127.0.0.1") & ";Database=" & Setting("TDS_DATABASE", "ALTALIO") &
            ";User=" & Setting("TDS_USER", "sa") & ";Password=" & Setting("TDS_PASSWORD", "TdsStub.1")
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>A saved customer with a company number and an invoiced order for it with the given reference.</summary>
    Private Shared Function OrderFor(companyNo As String, yourRef As String) As DRANEVEX.Order
        ' The customer is saved before the order is built, because the order refers to it only by
        ' the ID that Save assigns.
        Dim c As New DRANEVEX.Customer("Mottaker AS")
        c.AutoNewNo = True
        c.CompanyNo = companyNo
        c.Save()
        Dim o As New DRANEVEX.Order
        o.Customer.ID = c.ID
        o.YourRef = yourRef
        ' Invoiced as the invoice run does it: date, due date and the next invoice number.
        o.InvoiceDate = Date.Today
        o.DueDate = Date.Today.AddDays(14)
        ' The invoice number is taken from a freshly loaded Setup, so the file name the EHF test
        ' expects depends on the value this call returns.
        o.SetInvoiceNo(New DRANEVEX.Setup().NextInvoiceNo)
        Return o
    End Function

    Private Function LocalPrinting() As DRANEVEX.SetupPrinting
        Dim p As New DRANEVEX.SetupPrinting
        p.EHFDeliveryMethod = DRANEVEX.EHFDeliveryMethodEnum.SaveLocally
        p.EHFInvoicePath = mFolder
        ' EhfInvoiceIsSavedLocallyAndReadsBack opens "F" & InvoiceNo & ".xml" in the folder, so
        ' with this pattern the saved file must come out under that name.
        p.EHFInvoiceName = "{1}{0}.xml"
        Return p
    End Function

    <Fact>
    Public Sub SafTFileIsWrittenForTheYearAndReadsBack()
        ' The folder is new for this test, so Assert.Single holds only if MakeFile writes exactly
        ' one file with the SAF-T prefix.
        DRANEVEX.SignatureLog.MakeFile(mFolder, 2025)

        Dim files = Directory.GetFiles(mFolder, "SAF-T Cash Register_*")
        Assert.Single(files)
        Dim file As DRANEVEX.SAF_T.auditfile
        Using r As New StreamReader(files(0))
            file = CType(New XmlSerializer(GetType(DRANEVEX.SAF_T.auditfile)).Deserialize(r), DRANEVEX.SAF_T.auditfile)
        End Using
        Assert.Equal("2025", file.header.fiscalYear)
        Assert.Equal(New Date(2025, 1, 1), file.header.startDate)
        Assert.Equal(New Date(2025, 12, 31), file.header.endDate)
        Assert.Equal(DRANEVEX.SAF_T.Currencycode.NOK, file.header.curCode)
        ' The stored company number may contain spaces or letters, so the expected ident is its
        ' digits-only form from GetOnlyDigits.
        Assert.Equal(DRANEVEX.UBL.GetOnlyDigits(New DRANEVEX.Setup().CompanyNo), file.company.companyIdent)
    End Sub

    <Fact>
    Public Sub SafTFileDropsCharactersXmlCannotCarryFromACustomersEmail()
        ' A control character typed into a customer's e-mail would make the file unreadable.
        Dim c As New DRANEVEX.Customer("Epostkunde AS")
        c.AutoNewNo = True
        ' ChrW(1) is a control character that XML 1.0 does not allow. The file would fail to
        ' deserialize if it were written as is, and the expected address is the same text with
        ' only that character removed.
        c.Email = "kari" & ChrW(1) & "@firma.no"
        c.Save()

        DRANEVEX.SignatureLog.MakeFile(mFolder, 2025)

        Dim file As DRANEVEX.SAF_T.auditfile
        Using r As New StreamReader(Directory.GetFiles(mFolder, "SAF-T Cash Register_*")(0))
            file = CType(New XmlSerializer(GetType(DRANEVEX.SAF_T.auditfile)).Deserialize(r), DRANEVEX.SAF_T.auditfile)
        End Using
        ' Customers are written with the ID "C" followed by the customer number. Single fails if
        ' this customer appears zero times or more than once.
        Dim written = file.company.customersSuppliers.Single(Function(x) x.custSupID = "C" & c.CustomerNo)
        Assert.Equal("kari@firma.no", written.eMail)
    End Sub

    <Fact>
    Public Sub EhfInvoiceIsSavedLocallyAndReadsBack()
        ' The company number carries a country prefix and a VAT suffix. The invoice must reduce it
        ' to the nine digits 987654321 as the endpoint, with scheme 0192.
        Dim o = OrderFor("NO 987654321 MVA", "Kari Nordmann")

        ' WriteEhf reports success as an empty string and failure as a message, as the next test
        ' shows.
        Assert.Equal(String.Empty, DRANEVEX.UBL.WriteEhf(o, New DRANEVEX.Setup, LocalPrinting(), Nothing))

        Dim invoice As DRANEVEX.EHF.InvoiceType
        Using r As New StreamReader(Path.Combine(mFolder, "F" & o.InvoiceNo & ".xml"))
            invoice = CType(New XmlSerializer(GetType(DRANEVEX.EHF.InvoiceType)).Deserialize(r), DRANEVEX.EHF.InvoiceType)
        End Using
        Assert.Equal("380", invoice.InvoiceTypeCode.Value)
        Assert.Equal("Kari Nordmann", invoice.BuyerReference.Value)
        Assert.Equal("987654321", invoice.AccountingCustomerParty.Party.EndpointID.Value)
        Assert.Equal("0192", invoice.AccountingCustomerParty.Party.EndpointID.schemeID)
    End Sub

    <Fact>
    Public Sub EhfInvoiceWithoutYourRefIsRefusedAndNothingIsSaved()
        Dim o = OrderFor("987654321", String.Empty)

        Assert.Equal("EHF krever Deres Ref på ordren.", DRANEVEX.UBL.WriteEhf(o, New DRANEVEX.Setup, LocalPrinting(), Nothing))
        ' The refusal has to come before anything is written: the folder must stay empty.
        Assert.Empty(Directory.GetFiles(mFolder))
    End Sub

End Class
