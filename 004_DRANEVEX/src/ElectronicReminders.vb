' Three public entry points drive all output: GenerateDeposits takes payments, while
' SendToFactoring and GenerateReminders take orders, and each receives a Setup. The order-based
' entry points first group orders by invoice number into the private Invoice class. Each entry
' point then makes sure the output folder exists, falling back to the system temp folder, and
' calls one private writer per format; the writer creates the file or files and returns their
' paths. The entry point delivers those paths by WebClient FTP, StoreFile, or Email.SendEmail, and
' turns the outcome into a user message. Writers share no state; they take customer, date and
' reference fields from the first order of each invoice and sum amounts over all of its orders.
' FactoringGetPDF renders FactoringPrintDocument through a preview controller and copies the page
' images into a C1PdfDocument, which is attached to the factoring e-mail.
Imports C1.C1Pdf
Imports PELLANOR
Imports System.Text
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only shared members and two private nested classes, so callers use it without creating an
''' instance.
''' </summary>
Public Class ElectronicReminders
    <System.ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum ReminderFormat
        None
        Hokas
        Ikas
        IFS
        Predator
    End Enum
    ''' <summary>
    ''' Collects every order that carries the same invoice number. The constructor requires a first
    ''' order, so Orders(0) always exists, and the writers rely on it for customer, dates, KID and
    ''' references.
    ''' </summary>
    Private Class Invoice
        ''' <summary>
        ''' SendToFactoring and GenerateReminders call this for the first order of an invoice number
        ''' and then add each later order with that number to Orders.
        ''' </summary>
        Public Sub New(ByVal Order As Order)
            Orders.Add(Order)
        End Sub
        Public Orders As New List(Of Order)

        ''' <summary>
        ''' Sums on every read rather than caching, so an order added later is included. For
        ''' example, two orders with net 100 and 50 give 150.
        ''' </summary>
        Public ReadOnly Property NetAmount() As Decimal
            Get
                Dim Result As Decimal = Decimal.Zero
                For Each Order In Orders
                    Result += Order.NetAmount
                Next
                Return Result
            End Get
        End Property
        ''' <summary>
        ''' Summed over all orders like NetAmount. Writers that send net and VAT separately read
        ''' both properties, so the two parts come from the same set of orders.
        ''' </summary>
        Public ReadOnly Property VatAmount() As Decimal
            Get
                Dim Result As Decimal = Decimal.Zero
                For Each Order In Orders
                    Result += Order.VatAmount
                Next
                Return Result
            End Get
        End Property
        ''' <summary>
        ''' The writers use this sum to choose between credit and debit records and as the gross
        ''' amount. Some writers instead add NetAmount and VatAmount, which may not equal this sum.
        ''' </summary>
        Public ReadOnly Property Amount() As Decimal
            Get
                Dim Result As Decimal = Decimal.Zero
                For Each Order In Orders
                    Result += Order.Amount
                Next
                Return Result
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Returns a message for the user, or an empty string when nothing was written or sent. Only
    ''' the Hokas format has a deposit writer here.
    ''' </summary>
    Public Shared Function GenerateDeposits(ByVal Deposits As SmartList(Of Deposit), setup As Setup) As String
        ' These two checks return before any folder is touched, so a disabled format or an empty
        ' list leaves no trace on disk.
        If setup.ReminderFormat = DRANEVEX.ElectronicReminders.ReminderFormat.None Then Return String.Empty
        If Deposits.Count = 0 Then Return String.Empty
        Dim WritePath As String = setup.AccountingJournalPath
        ' Chooses the output folder from the configured journal path, with the default journal
        ' path passed as the alternative.
        Dim SelectedPath As String = ObjectBase.IsNullOrEmpty(WritePath, setup.DefaultAccountingjournalPath)
        Dim DirInfo As New IO.DirectoryInfo(SelectedPath)
        ' If the folder cannot be created, the file goes to the system temp folder. SelectedPath
        ' is then shown in failure messages so the user can find the file.
        If DirInfo.Exists = False Then
            Try
                DirInfo.Create()
            Catch ex As Exception
                SelectedPath = IO.Path.GetTempPath
            End Try
        End If
        DirInfo = Nothing
        Dim FilesToUpload As New List(Of String)
        Select Case setup.ReminderFormat
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Hokas
                ' The ReminderEmail setting is passed as the writer's CustomerNo parameter, so
                ' that value fills the first column of every deposit line.
                FilesToUpload.Add(HokasDepositsToDisk(SelectedPath, Deposits, setup.ReminderEmail))
        End Select
        If FilesToUpload.Count > 0 Then
            Select Case setup.ReminderFormat
                Case DRANEVEX.ElectronicReminders.ReminderFormat.Hokas
                    Dim Client As New WebClient
                    Client.Credentials = New NetworkCredential(setup.ReminderUsername, setup.ReminderPassword)
                    Try
                        ' The first failed upload ends the loop. Files sent before it stay on the
                        ' server, and the message includes the folder and the exception text.
                        For Each FileToUpload In FilesToUpload
                            Client.UploadFile("ftp://ftp1.hokas.no/" & IO.Path.GetFileName(FileToUpload), FileToUpload)
                        Next
                    Catch ex As Exception
                        Return "Fil med innbetalinger til Høkas er generert, men opplasting til FTP feilet." & vbNewLine & "Send fila manuelt pr e-post..." & vbNewLine & "Den ligger i mappen " & SelectedPath & vbNewLine & vbNewLine & "(" & ex.Message & ")"
                    End Try
                    ' Reached only when every file in the list was uploaded without an exception.
                    Return "Fil med innbetalinger til Høkas er sendt på FTP"
                Case DRANEVEX.ElectronicReminders.ReminderFormat.Ikas
                    If setup.ReminderEmail <> String.Empty Then
                        Dim MailResult As String = Email.SendEmail(False, setup.LicenceNo, setup.DefaultEmail, setup.Name, setup.ReminderEmail, String.Empty, String.Empty, "Innbetalinger fra kunder", "Her er innbetalingsfila fra " & setup.Name, FilesToUpload.ToArray)
                        If String.IsNullOrWhiteSpace(MailResult) Then
                            Return "Fil med innbetalinger til Ikas er sendt pr e-post"
                        Else
                            Return "Fil med innbetalinger til Ikas er generert men kunne ikke sendes på e-post." & vbNewLine & MailResult & vbNewLine & vbNewLine & "Send filen manuelt denne gangen." & vbNewLine & "Den ligger i mappen " & SelectedPath
                        End If
                    Else
                        Return "Fil med innbetalinger til Ikas er generert." & vbNewLine & vbNewLine & "Den ligger i mappen " & SelectedPath
                    End If
                Case Else
                    Return String.Empty
            End Select
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Sends only orders flagged for factoring. It returns Result.None when there is nothing to
    ''' send and Warning for every delivery problem; OK is returned only after an ftp/sftp transfer
    ''' or an e-mail succeeds.
    ''' </summary>
    Public Shared Function SendToFactoring(ByVal OrdersToSend As SmartList(Of Order), setup As Setup) As FunctionResult
        ' An empty input gives Result.None with no message, so the caller can tell "nothing to do"
        ' apart from success.
        If OrdersToSend.Count = 0 Then Return New FunctionResult(Result.None, String.Empty)
        Dim InvoicesToSend As New Dictionary(Of Integer, Invoice)
        For Each Order In OrdersToSend
            ' Orders without the Factoring flag are skipped, so a non-empty input can still end in
            ' the Result.None return below.
            If Order.Factoring Then
                ' Groups by invoice number. For example, orders for invoices 1001, 1001 and 1002
                ' become two Invoice entries, and entry 1001 holds two orders.
                If InvoicesToSend.ContainsKey(Order.InvoiceNo) Then
                    InvoicesToSend(Order.InvoiceNo).Orders.Add(Order)
                Else
                    InvoicesToSend.Add(Order.InvoiceNo, New Invoice(Order))
                End If
            End If
        Next
        If InvoicesToSend.Count = 0 Then Return New FunctionResult(Result.None, String.Empty)
        ' Layout, client number, credentials and destination come from a newly constructed
        ' SetupFactoring, not from the setup parameter.
        Dim SetupFactoring As New SetupFactoring
        ' This check runs before any folder or file is created, so a missing layout leaves nothing
        ' on disk.
        If SetupFactoring.FactoringLayout = FactoringLayoutEnum.None Then
            Return (New FunctionResult(Result.Warning, "Det er fakturaer som er skrevet ut med factoring, men Factoringoppsettet er satt til (ingen)" & vbNewLine & "Korriger factoringoppsett og kjør en kopi"))
        End If
        Dim WritePath As String = setup.AccountingJournalPath
        Dim SelectedPath As String = ObjectBase.IsNullOrEmpty(WritePath, setup.DefaultAccountingjournalPath)
        Dim DirInfo As New IO.DirectoryInfo(SelectedPath)
        If DirInfo.Exists = False Then
            Try
                DirInfo.Create()
            Catch ex As Exception
                SelectedPath = IO.Path.GetTempPath
            End Try
        End If
        DirInfo = Nothing
        Dim FilesToUpload As New List(Of String)
        ' SGFinans yields two paths (invoices, then customers) and the other layouts yield one. A
        ' layout with no Case here leaves FilesToUpload empty, yet the delivery steps below still
        ' run.
        Select Case SetupFactoring.FactoringLayout
            Case FactoringLayoutEnum.SGFinans
                FilesToUpload.AddRange(SGFinansToDisk(SelectedPath, InvoicesToSend, SetupFactoring))
            Case FactoringLayoutEnum.SveaFinans
                FilesToUpload.Add(SveaFinansToDisk(SelectedPath, InvoicesToSend, SetupFactoring))
            Case FactoringLayoutEnum.GothiaFinans
                FilesToUpload.Add(GothiaFinansToDisk(SelectedPath, InvoicesToSend, SetupFactoring))
            Case FactoringLayoutEnum.DnB
                FilesToUpload.Add(DnBToDisk(SelectedPath, InvoicesToSend, SetupFactoring))
            Case FactoringLayoutEnum.NordeaFinans
                FilesToUpload.Add(NordeaFinansToDisk(SelectedPath, InvoicesToSend, SetupFactoring))
        End Select
        ' The Email setting holds either an ftp/sftp address or an e-mail address. An empty value
        ' skips delivery and gives the warning at the end.
        If SetupFactoring.Email <> String.Empty Then
            ' The scheme test ignores case and surrounding spaces. Any other text is treated as an
            ' e-mail address.
            If SetupFactoring.Email.Trim.ToLower.StartsWith("ftp://") OrElse SetupFactoring.Email.Trim.ToLower.StartsWith("sftp://") Then
                ' Without SharedProVersion, no transfer is tried; the generated paths are joined
                ' into the warning so the user can send them by hand.
                If Not Setup.SharedProVersion Then Return New FunctionResult(Result.Warning, "Fil til factoring er generert men kunne ikke sendes på ftp/sftp." & vbNewLine & "Dette krever PRO versjonen av Galderel." & vbNewLine & vbNewLine & "Send filene manuelt denne gangen. (" & Join(FilesToUpload.ToArray, ", ") & ")")
                Dim FtpAdde As Uri
                Try
                    ' A destination that starts with the scheme but cannot be parsed as a Uri ends
                    ' with a warning that includes the parser's message.
                    FtpAdde = New Uri(SetupFactoring.Email.Trim)
                Catch ex As Exception
                    Return New FunctionResult(Result.Warning, "Fil til factoring er generert men kunne ikke sendes." & vbNewLine & "Kjenner ikke igjen formatet på stien." & vbNewLine & vbNewLine & "Send filene manuelt denne gangen. (" & Join(FilesToUpload.ToArray, ", ") & ")" & vbNewLine & vbNewLine & "(" & ex.Message & ")")
                End Try
                For Each FileNameSent In FilesToUpload
                    Try
                        ' Each file is read fully into memory and handed to StoreFile together
                        ' with the parsed address, the file name and the SetupFactoring
                        ' credentials.
                        Using FileOut = New IO.FileStream(FileNameSent, IO.FileMode.Open)
                            Using MemoryStream = New IO.MemoryStream
                                FileOut.CopyTo(MemoryStream)
                                StoreFile.StoreFile(FtpAdde, IO.Path.GetFileName(FileNameSent), SetupFactoring.Username, SetupFactoring.Password, MemoryStream)
                            End Using
                        End Using
                    Catch ex As Exception
                        ' The singular or plural wording depends on how many files were generated,
                        ' not on how many had been sent before the failure.
                        If FilesToUpload.Count = 1 Then
                            Return New FunctionResult(Result.Warning, "Fil til factoring er generert men kunne ikke sendes på grunn av en feilmelding." & vbNewLine & vbNewLine & "Send filene manuelt denne gangen. (" & Join(FilesToUpload.ToArray, ", ") & ")" & vbNewLine & vbNewLine & "(" & ex.Message & ")")
                        End If
                        Return New FunctionResult(Result.Warning, "Filer til factoring er generert men kunne ikke sendes på grunn av en feilmelding." & vbNewLine & vbNewLine & "Send filene manuelt denne gangen. (" & Join(FilesToUpload.ToArray, ", ") & ")" & vbNewLine & vbNewLine & "(" & ex.Message & ")")
                    End Try
                Next
                ' Scheme is "ftp" or "sftp" here, as the prefix test above allows only these two.
                Return (New FunctionResult(Result.OK, "Fil er sendt til factoring pr. " & FtpAdde.Scheme))
            End If
            ' For e-mail delivery, a PDF list of the invoices is attached first, followed by each
            ' generated data file.
            Dim Attachments As New List(Of PELLANOR.no.galderel.webservices.EmailAttachment)
            Try
                Dim PdfStream As New IO.MemoryStream
                ' FactoringGetPDF prints the list to preview images. It returns Nothing when no
                ' page was produced, and then only the data files are attached.
                Dim PDF As C1PdfDocument = FactoringGetPDF(InvoicesToSend, setup)
                If PDF IsNot Nothing Then
                    PDF.Save(PdfStream)
                    ' The PDF attachment name uses the same minute-resolution timestamp as the
                    ' data files, for example Factoring_20240131-1415.PDF.
                    Attachments.Add(Email.MakeAttachment(PdfStream.ToArray, "Factoring_" & Now.ToString("yyyyMMdd-HHmm") & ".PDF", Nothing, 0))
                End If
                For Each FileNameSent In FilesToUpload
                    Attachments.Add(Email.MakeAttachment(FileNameSent, Nothing, Nothing, 0))
                Next
            Catch ex As Exception
                Return New FunctionResult(Result.Warning, "Fil til factoring er generert men kunne ikke sendes på mail." & vbNewLine & "Kunne ikke legge til vedleggene" & vbNewLine & vbNewLine & "Send filene manuelt denne gangen. (" & Join(FilesToUpload.ToArray, ", ") & ")" & vbNewLine & vbNewLine & "(" & ex.Message & ")")
            End Try
            ' The subject is the factoring client number followed by the shop name. An empty or
            ' whitespace result from SendEmail is treated as success.
            Dim MailResult As String = Email.SendEmail(False, setup.LicenceNo, setup.DefaultEmail, setup.Name, SetupFactoring.Email, String.Empty, String.Empty, SetupFactoring.ClientNo & " " & setup.Name, "Vedlagt ligger spesifikasjon og importfil.", Attachments.ToArray)
            If String.IsNullOrWhiteSpace(MailResult) Then
                Return New FunctionResult(Result.OK, "Fil og fakturaliste er sendt til factoring pr e-post")
            Else
                Return New FunctionResult(Result.Warning, "Fil til factoring er generert men kunne ikke sendes på mail." & vbNewLine & MailResult & vbNewLine & vbNewLine & "Send filene manuelt denne gangen. (" & Join(FilesToUpload.ToArray, ", ") & ")")
            End If
        Else
            ' The files stay in SelectedPath, and their full paths are listed so they can be sent
            ' by hand.
            Return New FunctionResult(Result.Warning, "Fil til factoring er generert (" & Join(FilesToUpload.ToArray, ", ") & "), men det var ikke satt opp e-post til factoringselskapet." & vbNewLine & "Filen er ikke sendt. Send denne manuelt nå, eller legg inn e-post adresse og kjør en kopi")
        End If
    End Function
    ''' <summary>
    ''' Unlike SendToFactoring, every order is used whatever its Factoring flag, and the format
    ''' comes from Setup.ReminderFormat.
    ''' </summary>
    Public Shared Function GenerateReminders(ByVal OrdersToSend As SmartList(Of Order), Setup As Setup) As FunctionResult
        If Setup.ReminderFormat = DRANEVEX.ElectronicReminders.ReminderFormat.None Then Return New FunctionResult(Result.None, String.Empty)
        ' An empty list counts as OK with a message, whereas SendToFactoring returns Result.None
        ' for the same case.
        If OrdersToSend.Count = 0 Then Return New FunctionResult(Result.OK, "Ingen fakturaer å sende til kreditadministrasjon")

        Dim InvoicesToSend As New Dictionary(Of Integer, Invoice)
        ' Same grouping as in SendToFactoring: all orders with one invoice number end up in one
        ' Invoice.
        For Each Order In OrdersToSend
            If InvoicesToSend.ContainsKey(Order.InvoiceNo) Then
                InvoicesToSend(Order.InvoiceNo).Orders.Add(Order)
            Else
                InvoicesToSend.Add(Order.InvoiceNo, New Invoice(Order))
            End If
        Next
        Dim WritePath As String = Setup.AccountingJournalPath
        Dim SelectedPath As String = ObjectBase.IsNullOrEmpty(WritePath, Setup.DefaultAccountingjournalPath)
        Dim DirInfo As New IO.DirectoryInfo(SelectedPath)
        If DirInfo.Exists = False Then
            Try
                DirInfo.Create()
            Catch ex As Exception
                SelectedPath = IO.Path.GetTempPath
            End Try
        End If
        DirInfo = Nothing
        Dim FilesToUpload As New List(Of String)
        Select Case Setup.ReminderFormat
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Hokas
                ' As in GenerateDeposits, ReminderEmail is passed as the Hokas customer number
                ' column.
                FilesToUpload.Add(HokasToDisk(SelectedPath, InvoicesToSend, Setup.ReminderEmail))
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Ikas
                FilesToUpload.Add(IkasToDisk(SelectedPath, InvoicesToSend))
            Case DRANEVEX.ElectronicReminders.ReminderFormat.IFS
                FilesToUpload.Add(IFSToDisk(SelectedPath, InvoicesToSend))
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Predator
                FilesToUpload.Add(PredatorToDisk(SelectedPath, InvoicesToSend))
        End Select
        Select Case Setup.ReminderFormat
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Hokas
                Dim Client As New WebClient
                Client.Credentials = New NetworkCredential(Setup.ReminderUsername, "<HOKAS_FTP_PASSWORD>")
                ' The first failed upload ends the loop. This warning names only the folder;
                ' unlike the deposit message, it does not include the exception text.
                Try
                    For Each FileToUpload In FilesToUpload
                        Client.UploadFile("ftp://ftp1.hokas.no/" & IO.Path.GetFileName(FileToUpload), FileToUpload)
                    Next
                Catch ex As Exception
                    Return New FunctionResult(Result.Warning, "Fila til Høkas er generert, men opplasting til FTP feilet." & vbNewLine & "Send fila manuelt pr e-post..." & vbNewLine & "Den ligger i mappen " & SelectedPath)
                End Try
                Return New FunctionResult(Result.OK, "Fil til Høkas er sendt på FTP")
            ' The Ikas, IFS and Predator branches share one pattern. With ReminderEmail set, the
            ' file is mailed and an empty SendEmail result counts as sent. Without it, the file is
            ' only left on disk and the result is still OK.
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Ikas
                If Setup.ReminderEmail <> String.Empty Then
                    Dim MailResult As String = Email.SendEmail(False, Setup.LicenceNo, Setup.DefaultEmail, Setup.Name, Setup.ReminderEmail, String.Empty, String.Empty, "Fakturainformasjon", "Her er faktura fila fra " & Setup.Name, FilesToUpload.ToArray)
                    If String.IsNullOrWhiteSpace(MailResult) Then
                        Return New FunctionResult(Result.OK, "Fil til Ikas er sendt pr e-post")
                    Else
                        Return New FunctionResult(Result.Warning, "Fil til Ikas er generert men kunne ikke sendes på mail." & vbNewLine & MailResult & vbNewLine & vbNewLine & "Send filen manuelt denne gangen." & vbNewLine & "Den ligger i mappen " & SelectedPath)
                    End If
                Else
                    Return (New FunctionResult(Result.OK, "Fil til Ikas er generert"))
                End If
            Case DRANEVEX.ElectronicReminders.ReminderFormat.IFS
                If Setup.ReminderEmail <> String.Empty Then
                    Dim MailResult As String = Email.SendEmail(False, Setup.LicenceNo, Setup.DefaultEmail, Setup.Name, Setup.ReminderEmail, String.Empty, String.Empty, "Fakturainformasjon", "Her er faktura fila fra " & Setup.Name, FilesToUpload.ToArray)
                    If String.IsNullOrWhiteSpace(MailResult) Then
                        Return New FunctionResult(Result.OK, "Fil til IFS er sendt pr e-post")
                    Else
                        Return New FunctionResult(Result.Warning, "Fil til IFS er generert men kunne ikke sendes på mail." & vbNewLine & MailResult & vbNewLine & vbNewLine & "Send filen manuelt denne gangen." & vbNewLine & "Den ligger i mappen " & SelectedPath)
                    End If
                Else
                    Return (New FunctionResult(Result.OK, "Fil til Ifs er generert"))
                End If
            Case DRANEVEX.ElectronicReminders.ReminderFormat.Predator
                If Setup.ReminderEmail <> String.Empty Then
                    Dim MailResult As String = Email.SendEmail(False, Setup.LicenceNo, Setup.DefaultEmail, Setup.Name, Setup.ReminderEmail, String.Empty, String.Empty, "Fakturainformasjon", "Her er faktura fila fra " & Setup.Name, FilesToUpload.ToArray)
                    If String.IsNullOrWhiteSpace(MailResult) Then
                        Return New FunctionResult(Result.OK, "Fil til kreditadministrasjon er sendt pr e-post")
                    Else
                        Return New FunctionResult(Result.Warning, "Fil til kreditadministrasjon er generert men kunne ikke sendes på mail." & vbNewLine & MailResult & vbNewLine & vbNewLine & "Send filen manuelt denne gangen." & vbNewLine & "Den ligger i mappen " & SelectedPath)
                    End If
                Else
                    Return (New FunctionResult(Result.OK, "Fil til kreditadministrasjon er generert"))
                End If
        End Select
        ' Only reached if ReminderFormat holds a value not listed in the enum.
        Return New FunctionResult(Result.None, String.Empty)
    End Function
    ''' <summary>
    ''' Returns a PDF whose pages are images of the printed factoring list, or Nothing if printing
    ''' produced no page.
    ''' </summary>
    Private Shared Function FactoringGetPDF(ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal setup As Setup) As C1.C1Pdf.C1PdfDocument
        ' PreviewPrintController keeps each printed page as an image in memory instead of sending
        ' it to a printer.
        Dim PrintController As New Printing.PreviewPrintController
        Dim PrintDoc As New FactoringPrintDocument(New List(Of Invoice)(InvoicesToSend.Values), setup)
        PrintDoc.PrintController = PrintController
        ' The configured printer supplies the page settings. Setting PrinterName to Nothing when
        ' that printer is not valid switches back to the default printer.
        If Not String.IsNullOrEmpty(setup.Printer) Then PrintDoc.PrinterSettings.PrinterName = setup.Printer
        If Not PrintDoc.PrinterSettings.IsValid Then PrintDoc.PrinterSettings.PrinterName = Nothing
        ' Print runs OnBeginPrint, which forces A4 portrait, and then calls OnPrintPage until
        ' HasMorePages is False.
        PrintDoc.Print()
        Dim PageInfo() As Printing.PreviewPageInfo = PrintController.GetPreviewPageInfo
        If PageInfo.Length > 0 Then
            ' Page size and orientation are read after Print, so they reflect the A4 portrait that
            ' OnBeginPrint forced.
            Dim Pdf As New C1.C1Pdf.C1PdfDocument(PrintDoc.DefaultPageSettings.PaperSize.Kind, PrintDoc.DefaultPageSettings.Landscape)
            Pdf.FontType = FontTypeEnum.Embedded
            ' A new C1PdfDocument already has one page, so only later images call NewPage first.
            ' Three preview pages give two NewPage calls.
            Pdf.DrawImage(PageInfo(0).Image, Pdf.PageRectangle)
            For i As Integer = 1 To PageInfo.Length - 1
                Pdf.NewPage()
                Pdf.DrawImage(PageInfo(i).Image, Pdf.PageRectangle)
            Next
            Return Pdf
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills a DnB.BatchCollection object graph with one batch, one DnB.Invoice per grouped
    ''' invoice, one OrderDetails per order and one ItemLine per order line. XmlSerializer then
    ''' writes the whole graph. Text values are cut with Left to fixed maximum lengths.
    ''' </summary>
    Private Shared Function DnBToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal SetupFactoring As SetupFactoring) As String
        ' The name has minute resolution, and the StreamWriter below overwrites, so a second run
        ' in the same minute replaces the earlier file.
        Dim FileName As String = IO.Path.Combine(Path, "Factoring_" & Now.ToString("yyyyMMdd-HHmm") & ".xml")
        Dim BatchCollection As New DnB.BatchCollection
        BatchCollection.Version = "3.0"
        BatchCollection.DefinedBy = "DNB Finans"
        BatchCollection.TransferDateTime = Now
        BatchCollection.Batch = New DnB.Batch() {New DnB.Batch}
        BatchCollection.Batch(0).ClientId = SetupFactoring.ClientNo
        ' The client name comes from the shared company name on Setup, cut to 35 characters.
        BatchCollection.Batch(0).ClientName = Left(Setup.SharedName, 35)
        BatchCollection.Batch(0).BatchDate = Now
        BatchCollection.Batch(0).BatchNbr = 1
        BatchCollection.Batch(0).InvSys = "Galderel"
        BatchCollection.Batch(0).InvSysVer = Left(My.Application.Info.Version.ToString, 10)

        Dim InvoiceList As New List(Of DnB.Invoice)
        For Each Pair In InvoicesToSend
            Dim Invoice As New DnB.Invoice
            ' A negative total makes a credit note. A total of exactly zero is sent as an ordinary
            ' invoice.
            If Pair.Value.Amount < 0 Then
                Invoice.InvType = DnB.InvoiceInvType.CreditNote
            Else
                Invoice.InvType = DnB.InvoiceInvType.Invoice
            End If
            ' Any currency code that is blank or not three characters long falls back to NOK, so
            ' "EURO" is sent as "NOK".
            If String.IsNullOrWhiteSpace(Pair.Value.Orders(0).CurrencyISO) OrElse Pair.Value.Orders(0).CurrencyISO.Length <> 3 Then
                Invoice.InvCcy = "NOK"
            Else
                Invoice.InvCcy = Pair.Value.Orders(0).CurrencyISO
            End If
            Invoice.Debtor = New DnB.Debtor
            Invoice.Debtor.DebtorName = Left(Pair.Value.Orders(0).GetCustomer.Name, 35)
            Invoice.Debtor.ItemElementName = DnB.ItemChoiceType.ClientDebtorNbr
            Invoice.Debtor.Item = Pair.Value.Orders(0).GetCustomer.CustomerNo
            ' The VAT number is the digit string from UBL.GetOnlyDigits. When that string is empty
            ' or longer than 17 characters, "N/A" is sent instead.
            Dim Digits As String = UBL.GetOnlyDigits(Pair.Value.Orders(0).GetCustomer.CompanyNo)
            If String.IsNullOrWhiteSpace(Digits) OrElse Digits.Length > 17 Then
                Invoice.Debtor.DebtorVATNbr = "N/A"
            Else
                Invoice.Debtor.DebtorVATNbr = Digits
            End If
            ' The postal address uses MailingAddress, else MailingAddress2, else stays unset. The
            ' phone and e-mail steps below use the same first-non-blank rule.
            If Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.MailingAddress) Then
                Invoice.Debtor.DebtorPostalAddr = Left(Pair.Value.Orders(0).GetCustomer.MailingAddress, 35)
            ElseIf Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.MailingAddress2) Then
                Invoice.Debtor.DebtorPostalAddr = Left(Pair.Value.Orders(0).GetCustomer.MailingAddress2, 35)
            End If
            If Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.VisitingAddress) Then
                Invoice.Debtor.DebtorSuplAddr = Left(Pair.Value.Orders(0).GetCustomer.VisitingAddress, 35)
            End If
            Invoice.Debtor.DebtorPostalCode = Left(Pair.Value.Orders(0).GetCustomer.MailingZip, 9)
            Invoice.Debtor.DebtorCity = Left(Pair.Value.Orders(0).GetCustomer.MailingCity, 25)
            ' The country code falls back to NO unless Alpha2 holds exactly two characters.
            If String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.MailingCountry.Alpha2) OrElse Pair.Value.Orders(0).GetCustomer.MailingCountry.Alpha2.Length <> 2 Then
                Invoice.Debtor.DebtorCtryCode = "NO"
            Else
                Invoice.Debtor.DebtorCtryCode = Pair.Value.Orders(0).GetCustomer.MailingCountry.Alpha2
            End If
            If Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.Telephone) Then
                Invoice.Debtor.DebtorPhone = Left(Pair.Value.Orders(0).GetCustomer.Telephone, 15)
            ElseIf Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.Phone) Then
                Invoice.Debtor.DebtorPhone = Left(Pair.Value.Orders(0).GetCustomer.Phone, 15)
            End If
            If Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.Telefax) Then
                Invoice.Debtor.DebtorFax = Left(Pair.Value.Orders(0).GetCustomer.Telefax, 15)
            End If
            If Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.InvoiceEmail) Then
                Invoice.Debtor.DebtorEmail = Left(Pair.Value.Orders(0).GetCustomer.InvoiceEmail, 100)
            ElseIf Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).GetCustomer.Email) Then
                Invoice.Debtor.DebtorEmail = Left(Pair.Value.Orders(0).GetCustomer.Email, 100)
            End If
            Invoice.InvoiceHeader = New DnB.InvoiceHeader
            ' The invoice number is the dictionary key. Dates, payment term and KID come from the
            ' first order only.
            Invoice.InvoiceHeader.InvNbr = Pair.Key
            Invoice.InvoiceHeader.InvDate = Pair.Value.Orders(0).InvoiceDate
            Invoice.InvoiceHeader.DueDate = Pair.Value.Orders(0).DueDate
            Invoice.InvoiceHeader.PmtTerms = New DnB.InvoiceHeaderPmtTerms
            Invoice.InvoiceHeader.PmtTerms.PmtTermsText = Left(Pair.Value.Orders(0).PaymentTerm.Name, 35)
            If Not String.IsNullOrWhiteSpace(Pair.Value.Orders(0).KidCode) Then Invoice.InvoiceHeader.Kid = Pair.Value.Orders(0).KidCode
            Dim OrderDetailList As New List(Of DnB.OrderDetails)
            ' Each order becomes its own OrderDetails block, so an invoice built from three orders
            ' carries three order numbers.
            For Each Order In Pair.Value.Orders
                Dim OrderDetail As New DnB.OrderDetails
                OrderDetail.OrderNbr = Order.ID
                OrderDetail.OrderDate = Order.OrderDate
                If Not String.IsNullOrWhiteSpace(Order.Reference) Then OrderDetail.OrderRefTxt = Left(Order.Reference, 35)
                Dim ItemLineList As New List(Of DnB.ItemLine)
                For Each OrderLine In Order.OrderLines
                    Dim ItemLine As New DnB.ItemLine
                    ItemLine.ItemId = Left(OrderLine.ArticleNo, 15)
                    ItemLine.ItemDescr = Left(OrderLine.Description, 140)
                    ' AwayFromZero rounds 2.345 to 2.35 and -2.345 to -2.35, where the default
                    ' to-even rounding would give 2.34.
                    ItemLine.NbrOfUnits = Decimal.Round(OrderLine.Count, 2, MidpointRounding.AwayFromZero)
                    ' A unit is written only when the article's unit has a positive ID.
                    If OrderLine.Article.Unit.ID > 0 Then ItemLine.Unit = Left(OrderLine.Article.Unit.Name, 15)
                    ItemLine.UnitPrice = Decimal.Round(OrderLine.NetPrice, 2, MidpointRounding.AwayFromZero)
                    ' A discount is sent only when it is non-zero. ItemElementName marks Item as a
                    ' discount percentage, and invariant formatting keeps a point as the decimal
                    ' separator in any culture.
                    If OrderLine.Discount <> Decimal.Zero Then
                        ItemLine.ItemElementName = DnB.ItemChoiceType1.DiscPercent
                        ItemLine.Item = Decimal.Round(OrderLine.Discount, 2, MidpointRounding.AwayFromZero).ToString(Globalization.NumberFormatInfo.InvariantInfo)
                    End If
                    ItemLine.Amt = Decimal.Round(OrderLine.NetAmount, 2, MidpointRounding.AwayFromZero)
                    ItemLine.VATPct = Decimal.Round(OrderLine.VatPercentage, 2, MidpointRounding.AwayFromZero)
                    If Not String.IsNullOrWhiteSpace(OrderLine.Info) Then ItemLine.Txt = Left(OrderLine.Info, 140)
                    ' The first EAN is sent only when Ean.IsGTIN13 accepts it; otherwise the field
                    ' stays empty.
                    If Ean.IsGTIN13(OrderLine.Article.FirstEanNo) Then ItemLine.Ean = OrderLine.Article.FirstEanNo
                    ItemLineList.Add(ItemLine)
                Next
                OrderDetail.Item = ItemLineList.ToArray
                OrderDetailList.Add(OrderDetail)
            Next
            Invoice.Items = OrderDetailList.ToArray
            Invoice.Total = New DnB.InvoiceTotal
            ' Totals are rounded once from the unrounded sums, so they can differ from the added
            ' line amounts. Two lines of 0.005 each round to 0.01, while the total 0.01 stays
            ' 0.01.
            Invoice.Total.NetAmt = Decimal.Round(Pair.Value.NetAmount, 2, MidpointRounding.AwayFromZero)
            Invoice.Total.VATAmt = Decimal.Round(Pair.Value.VatAmount, 2, MidpointRounding.AwayFromZero)
            Invoice.Total.TotalAmt = Decimal.Round(Pair.Value.Amount, 2, MidpointRounding.AwayFromZero)
            ' The SetupFactoring invoice text goes into every invoice's AssignClause, cut to 800
            ' characters.
            Invoice.AssignClause = Left(SetupFactoring.InvoiceText, 800)
            InvoiceList.Add(Invoice)
        Next
        BatchCollection.Batch(0).Invoice = InvoiceList.ToArray
        Dim Serializer As New Xml.Serialization.XmlSerializer(GetType(DnB.BatchCollection))
        ' A StreamWriter created without an encoding writes UTF-8, and the serializer takes its
        ' XML declaration from that writer.
        Dim SW As New System.IO.StreamWriter(FileName, False)
        Serializer.Serialize(SW, BatchCollection)
        SW.Close()
        SW.Dispose()
        SW = Nothing
        Return FileName
    End Function
    ''' <summary>
    ''' Writes two UTF-16 XML documents side by side: one customer element per distinct customer
    ''' number and one invoice element per grouped invoice. It returns the invoice path first and
    ''' the customer path second.
    ''' </summary>
    Private Shared Function SGFinansToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal SetupFactoring As SetupFactoring) As List(Of String)
        Dim FileNameInvoices As String = IO.Path.Combine(Path, "Factoring_" & Now.ToString("yyyyMMdd-HHmm") & ".xml")
        ' Both writers stay open until the end of the method, so any exception before Close leaves
        ' both files locked and incomplete.
        Dim XmlDocInvoices As New Xml.XmlTextWriter(FileNameInvoices, System.Text.Encoding.Unicode)
        Dim FileNameCustomers As String = IO.Path.Combine(Path, "Kunde_" & Now.ToString("yyyyMMdd-HHmm") & ".xml")
        Dim XmlDocCustomers As New Xml.XmlTextWriter(FileNameCustomers, System.Text.Encoding.Unicode)


        XmlDocInvoices.WriteStartDocument()
        XmlDocInvoices.WriteStartElement("Fakturaer", "urn:sgfinans-factoring-no:faktura_schema")
        XmlDocCustomers.WriteStartDocument()
        XmlDocCustomers.WriteStartElement("Kunder", "urn:sgfinans-factoring-no:kunde_schema")
        Dim WrittenCustomers As New List(Of Integer)
        For Each KVP In InvoicesToSend
            ' Tracks written customer numbers, so the first invoice of each customer adds that
            ' customer's element and later invoices reuse it.
            If Not WrittenCustomers.Contains(KVP.Value.Orders(0).GetCustomer.CustomerNo) Then
                WrittenCustomers.Add((KVP.Value.Orders(0).GetCustomer.CustomerNo))
                XmlDocCustomers.WriteStartElement("Kunde")
                XmlDocCustomers.WriteElementString("Klientnr", SetupFactoring.ClientNo)
                XmlDocCustomers.WriteElementString("Kundenr", KVP.Value.Orders(0).GetCustomer.CustomerNo)
                XmlDocCustomers.WriteStartElement("OrgPersonnr")
                XmlDocCustomers.WriteElementString("Organisasjonsnr", KVP.Value.Orders(0).GetCustomer.CompanyNo)
                XmlDocCustomers.WriteEndElement()
                XmlDocCustomers.WriteStartElement("Navn")
                XmlDocCustomers.WriteElementString("EtternavnFirmanavn", KVP.Value.Orders(0).GetCustomer.Name)
                XmlDocCustomers.WriteEndElement()
                XmlDocCustomers.WriteStartElement("Adresse")
                ' In VB an empty string equals Nothing, so an address of only spaces trims to ""
                ' and MailingAddress2 is used instead.
                If KVP.Value.Orders(0).GetCustomer.MailingAddress.Trim = Nothing Then
                    XmlDocCustomers.WriteElementString("Postadresse", KVP.Value.Orders(0).GetCustomer.MailingAddress2)
                Else
                    XmlDocCustomers.WriteElementString("Postadresse", KVP.Value.Orders(0).GetCustomer.MailingAddress)
                End If
                XmlDocCustomers.WriteElementString("Postnr", KVP.Value.Orders(0).GetCustomer.MailingZip)
                XmlDocCustomers.WriteElementString("Poststed", KVP.Value.Orders(0).GetCustomer.MailingCity)
                ' A country ID of zero or less means none is set, and fixed Norwegian country
                ' values are written instead.
                If KVP.Value.Orders(0).GetCustomer.MailingCountry.ID > 0 Then
                    XmlDocCustomers.WriteElementString("Landnavn", KVP.Value.Orders(0).GetCustomer.MailingCountry.Name)
                    XmlDocCustomers.WriteElementString("LandkodeAlfa", KVP.Value.Orders(0).GetCustomer.MailingCountry.Alpha2)
                    XmlDocCustomers.WriteElementString("LandkodeNumerisk", KVP.Value.Orders(0).GetCustomer.MailingCountry.Numeric)
                Else
                    XmlDocCustomers.WriteElementString("Landnavn", "Norge")
                    XmlDocCustomers.WriteElementString("LandkodeAlfa", "NO")
                    XmlDocCustomers.WriteElementString("LandkodeNumerisk", 578)
                End If
                XmlDocCustomers.WriteEndElement()
                XmlDocCustomers.WriteElementString("Kontaktperson", KVP.Value.Orders(0).GetCustomer.Contact)
                XmlDocCustomers.WriteElementString("Telefonnr", KVP.Value.Orders(0).GetCustomer.Telephone)
                ' The currency is taken from the customer's currency record when it has a positive
                ' ID, otherwise NOK.
                If KVP.Value.Orders(0).GetCustomer.Currency.ID > 0 Then
                    XmlDocCustomers.WriteElementString("Valutakode", KVP.Value.Orders(0).GetCustomer.Currency.ISO)
                Else
                    XmlDocCustomers.WriteElementString("Valutakode", "NOK")
                End If
                XmlDocCustomers.WriteEndElement()
            End If
            XmlDocInvoices.WriteStartElement("Faktura")
            ' The sign of NetAmount selects code 9 or 1. The amount below is written without a
            ' sign, so this code alone tells a credit from a debit.
            If KVP.Value.NetAmount < 0 Then
                XmlDocInvoices.WriteElementString("Transaksjonskode", 9)
            Else
                XmlDocInvoices.WriteElementString("Transaksjonskode", 1)
            End If
            XmlDocInvoices.WriteElementString("Klientnr", SetupFactoring.ClientNo)
            XmlDocInvoices.WriteElementString("Kundenr", KVP.Value.Orders(0).GetCustomer.CustomerNo)
            XmlDocInvoices.WriteElementString("Fakturanr", KVP.Key)
            ' These dates are read with .Value, so the first order must have both an invoice date
            ' and a due date.
            XmlDocInvoices.WriteElementString("Fakturadato", KVP.Value.Orders(0).InvoiceDate.Value.ToString("yyMMdd"))
            XmlDocInvoices.WriteElementString("Forfallsdato", KVP.Value.Orders(0).DueDate.Value.ToString("yyMMdd"))
            ' The amount is rounded to two decimals, multiplied by 100 and made positive. For
            ' example, -1234.567 becomes 123457. The default to-even rounding makes 0.125 round to
            ' 0.12.
            XmlDocInvoices.WriteElementString("Belop", Math.Abs(Decimal.Round(KVP.Value.NetAmount + KVP.Value.VatAmount, 2) * 100).ToString("0"))
            XmlDocInvoices.WriteEndElement()
        Next
        ' Elements are closed innermost first. Close then flushes and releases both files before
        ' the caller reopens them to upload or attach.
        XmlDocCustomers.WriteEndElement()
        XmlDocInvoices.WriteEndElement()
        XmlDocCustomers.WriteEndDocument()
        XmlDocInvoices.WriteEndDocument()
        XmlDocCustomers.Close()
        XmlDocInvoices.Close()
        Dim Result As New List(Of String)
        Result.Add(FileNameInvoices)
        Result.Add(FileNameCustomers)
        Return Result
    End Function
    ''' <summary>
    ''' Writes a fixed-width ISO-8859-1 file: a "00" header, one "01" record per invoice and a "99"
    ''' trailer. Every field is padded and then cut with Substring, so it fills exactly its width.
    ''' </summary>
    Private Shared Function SveaFinansToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal SetupFactoring As SetupFactoring) As String
        ' https://www.sveafinans.no/integrasjon/deler-av-dokumentasjonen/filbeskrivelser/
        Dim InvoicesToSendKeys(InvoicesToSend.Count - 1) As Integer
        ' The keys are copied to an array only to reach the first invoice, whose journal number
        ' goes into the file name.
        InvoicesToSend.Keys.CopyTo(InvoicesToSendKeys, 0)
        ' The name is "f", then MMdd, then the last two digits of the zero-padded journal number,
        ' then "." and the client number. Journal 7 gives "07" and journal 123 gives "23".
        Dim FileName As String = IO.Path.Combine(Path, "f" & Now.ToString("MMdd") & Right(InvoicesToSend(InvoicesToSendKeys(0)).Orders(0).AccountingJournalNo.ToString.PadLeft(2, "0"c), 2) & "." & SetupFactoring.ClientNo)
        ' ISO-8859-1 stores æ, ø and å in one byte each, so byte positions match character
        ' positions.
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        ' The client number is zero-padded to 7, and a longer one keeps its first 7 characters.
        ' "123" becomes "0000123".
        FileOut.WriteLine("00" & SetupFactoring.ClientNo.PadLeft(7, "0"c).Substring(0, 7) & Now.ToString("yyyyMMdd"))

        ' Collects Amount over all invoices for the trailer, which holds the client number, the
        ' date, a 9-digit count and the total in cents with a trailing sign.
        Dim Total As Decimal = Decimal.Zero
        For Each KVP In InvoicesToSend
            Total += KVP.Value.Amount
            Dim Line As New StringBuilder
            Line.Append("01")
            Line.Append(SetupFactoring.ClientNo.PadLeft(7, "0"c).Substring(0, 7))
            ' Invoice number and customer number are zero-padded to 10 digits, so 4711 becomes
            ' "0000004711".
            Line.Append(KVP.Key.ToString("0000000000").Substring(0, 10))
            Line.Append(KVP.Value.Orders(0).GetCustomer.CustomerNo.ToString("0000000000").Substring(0, 10))
            Line.Append("00000")
            Line.Append(KVP.Value.Orders(0).GetCustomer.Name.PadRight(40).Substring(0, 40))
            ' The contact person is written only when the customer has ContactOnInvoice. Otherwise
            ' the 40 positions are spaces, and the same rule applies again in the delivery block.
            If KVP.Value.Orders(0).GetCustomer.ContactOnInvoice Then
                Line.Append(KVP.Value.Orders(0).GetCustomer.Contact.PadRight(40).Substring(0, 40))
            Else
                Line.Append(Space(40))
            End If
            Line.Append(KVP.Value.Orders(0).GetCustomer.MailingAddress.PadRight(40).Substring(0, 40))
            Line.Append(KVP.Value.Orders(0).GetCustomer.MailingZip.PadLeft(5, "0"c).Substring(0, 5))
            Line.Append(KVP.Value.Orders(0).GetCustomer.MailingCity.PadRight(20).Substring(0, 20))
            ' The organisation number is lowercased, and spaces, "mva" and "no" are removed before
            ' zero-padding. "NO 987 654 321 MVA" becomes "0987654321".
            Line.Append(KVP.Value.Orders(0).GetCustomer.CompanyNo.ToLower.Replace(" ", "").Replace("mva", "").Replace("no", "").PadLeft(10, "0"c).Substring(0, 10))
            Line.Append(KVP.Value.Orders(0).GetCustomer.Telephone.PadRight(18).Substring(0, 18))
            Line.Append(KVP.Value.Orders(0).GetCustomer.MailingCountry.Alpha2.PadRight(3).Substring(0, 3))
            ' A missing invoice date becomes today. A missing due date becomes the invoice date,
            ' or today if that is missing too.
            Line.Append((KVP.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMdd")))
            Line.Append((KVP.Value.Orders(0).DueDate.GetValueOrDefault(KVP.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now)).ToString("yyyyMMdd")))
            Line.Append(KVP.Value.Orders(0).Employee.Name.PadRight(32).Substring(0, 32))
            Line.Append(KVP.Value.Orders(0).YourRef.PadRight(32).Substring(0, 32))
            Line.Append(Space(32))  'Kreditnummer
            ' A non-zero exchange rate marks a currency invoice, which adds the currency code and
            ' the rate times 100 in 8 digits (10.25 gives "00001025"). Otherwise those 11
            ' positions are blank.
            If KVP.Value.Orders(0).ExchangeRate <> Decimal.Zero Then ' Valutafaktura 
                ' The amount in cents takes 11 digits and a trailing sign from the two-section
                ' format. 1234.50 gives "00000123450+" and -99.99 gives "00000009999-".
                Line.Append((KVP.Value.Amount * 100).ToString("00000000000+;00000000000-"))
                Line.Append((KVP.Value.VatAmount * 100).ToString("00000000000+;00000000000-"))
                Line.Append(KVP.Value.Orders(0).CurrencyISO.PadRight(3).Substring(0, 3))
                Line.Append((KVP.Value.Orders(0).ExchangeRate * 100).ToString("00000000"))
            Else
                Line.Append((KVP.Value.Amount * 100).ToString("00000000000+;00000000000-"))
                Line.Append((KVP.Value.VatAmount * 100).ToString("00000000000+;00000000000-"))
                Line.Append(Space(3))
                Line.Append(Space(8))
            End If
            Line.Append(Space(36))   'Fritekst
            Line.Append(Space(3))   'Vilkårskode, brukes ved kredittvisering ved elektronisk handel
            Line.Append(Space(1))   'Vilkårskategori, brukes ved elektronisk handel for forskjellig nummerering på samme kunde
            Line.Append(Space(3))   'Aksepttype, brukes kun hos SveaFinans
            Line.Append(KVP.Value.Orders(0).GetCustomer.Email.PadRight(50).Substring(0, 50))   'Kunde faktura e-post, ikke påkrevd
            Line.Append(Space(2))   'Anvendelse av dagssats
            Line.Append(Space(11))  'Dagssats
            Line.Append(Space(2))  'Bruk i framtiden
            ' The KID is zero-padded on the left to 25 characters.
            Line.Append(KVP.Value.Orders(0).KidCode.PadLeft(25, "0"c).Substring(0, 25)) 'KID-kode 
            ' The sign of Amount chooses between the credit and debit markers.
            If KVP.Value.Amount < 0 Then
                Line.Append("K")
            Else
                Line.Append("D")   '"D"=Debetfaktura, "K"=Kreditfaktura, " "=i bruk tidligere
            End If
            Line.Append(Space(1))  'Originalkundenr.
            Line.Append(Space(1))  'Negativ faktura
            Line.Append(Space(25))  'BankLiks-linje
            Line.Append(Space(8))  'Leverings dato (DatoPåkrevd)
            ' The delivery block repeats the customer name, the contact and the mailing address;
            ' it does not use the order's delivery fields.
            Line.Append(KVP.Value.Orders(0).GetCustomer.Name.PadRight(40).Substring(0, 40))   'Leveringsadresse linje 1 (leveringsadresse 1 påkrevd)
            If KVP.Value.Orders(0).GetCustomer.ContactOnInvoice Then
                Line.Append(KVP.Value.Orders(0).GetCustomer.Contact.PadRight(40).Substring(0, 40))
            Else
                Line.Append(Space(40))
            End If
            ' With no second address line, a blank 40-character field comes first and
            ' MailingAddress second, so the street always fills the last address field.
            If String.IsNullOrWhiteSpace(KVP.Value.Orders(0).GetCustomer.MailingAddress2) Then
                Line.Append(Space(40))
                Line.Append(KVP.Value.Orders(0).GetCustomer.MailingAddress.PadRight(40).Substring(0, 40))
            Else
                Line.Append(KVP.Value.Orders(0).GetCustomer.MailingAddress.PadRight(40).Substring(0, 40))
                Line.Append(KVP.Value.Orders(0).GetCustomer.MailingAddress2.PadRight(40).Substring(0, 40))
            End If
            Line.Append(KVP.Value.Orders(0).GetCustomer.MailingZip.PadRight(5).Substring(0, 5))
            Line.Append(KVP.Value.Orders(0).GetCustomer.MailingCity.PadRight(20).Substring(0, 20))
            FileOut.WriteLine(Line)
        Next
        'Footer
        FileOut.WriteLine("99" & SetupFactoring.ClientNo.PadLeft(7, "0"c).Substring(0, 7) & Now.ToString("yyyyMMdd") & InvoicesToSend.Count.ToString().PadLeft(9, "0"c).Substring(0, 9) & (Total * 100).ToString("000000000000+;000000000000-"))

        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' Maps an ISO currency code, in any case, to the numeric code used in NordeaFinansToDisk batch
    ''' headers. Every code not listed, NOK included, maps to 1.
    ''' </summary>
    Private Shared Function GetNordeaFinansCurrencyCode(ByVal iso As String) As Integer
        Select Case iso.ToLower
            Case "cad"
                Return 9
            Case "usd"
                Return 15
            Case "chf"
                Return 34
            Case "dkk"
                Return 42
            Case "sek"
                Return 44
            Case "isk"
                Return 46
            Case "gbp"
                Return 72
            Case "sgd"
                Return 88
            Case "jpy"
                Return 90
            Case "aud"
                Return 91
            Case "eur"
                Return 93
            Case "pln"
                Return 94

            Case Else
                Return 1
        End Select
    End Function
    ''' <summary>
    ''' Splits the invoices by the sign of Amount and then by currency code. Each currency group
    ''' becomes a batch: a "1" record with the batch total, followed by one "2" record per invoice.
    ''' The non-negative groups are written first with indicator "1", the negative groups after them
    ''' with indicator "2".
    ''' </summary>
    Private Shared Function NordeaFinansToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal SetupFactoring As SetupFactoring) As String
        ' The file name uses the first invoice's journal number unpadded, unlike the two-digit
        ' form in SveaFinansToDisk.
        Dim AccountingJournalNo As String = InvoicesToSend.First.Value.Orders(0).AccountingJournalNo
        Dim CreditInvoices As New Dictionary(Of Integer, List(Of Invoice))
        Dim DebetInvoices As New Dictionary(Of Integer, List(Of Invoice))

        For Each Pair In InvoicesToSend
            ' Negative invoices are collected in DebetInvoices and all others in CreditInvoices.
            ' The batch records below use the indicators "2" and "1" to match.
            If Pair.Value.Amount < 0 Then
                Dim reg As Integer = GetNordeaFinansCurrencyCode(Pair.Value.Orders(0).CurrencyISO)
                Dim Lst As List(Of Invoice)
                If DebetInvoices.TryGetValue(reg, Lst) Then
                    Lst.Add(Pair.Value)
                Else
                    DebetInvoices.Add(reg, New List(Of Invoice)({Pair.Value}))
                End If
            Else
                Dim reg As Integer = GetNordeaFinansCurrencyCode(Pair.Value.Orders(0).CurrencyISO)
                Dim Lst As List(Of Invoice)
                If CreditInvoices.TryGetValue(reg, Lst) Then
                    Lst.Add(Pair.Value)
                Else
                    CreditInvoices.Add(reg, New List(Of Invoice)({Pair.Value}))
                End If
            End If
        Next

        Dim FileName As String = IO.Path.Combine(Path, "f" & Now.ToString("MMdd") & AccountingJournalNo & "." & SetupFactoring.ClientNo)
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        ' Batch numbers start at the smallest invoice number and increase by one per currency
        ' group. Invoices 500 and 502, both NOK and positive, form one batch numbered 500: "00500"
        ' in the 5-wide field and "000500" in the 6-wide one.
        Dim InvoicesCounter As Integer = InvoicesToSend.Min(Function(item) item.Key)
        If CreditInvoices.Count > 0 Then
            For Each Pair In CreditInvoices
                ' Code 1 gets the fixed segment "530D0101". Any other currency gets "527E"
                ' followed by its two-digit code twice, so code 93 gives "527E9393".
                If Pair.Key = 1 Then
                    ' The batch total is the summed Amount in cents with 13 digits; 1200.50 gives
                    ' "0000000120050".
                    FileOut.WriteLine("1" & InvoicesCounter.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "530D0101" & InvoicesCounter.ToString.PadLeft(6, "0"c).Substring(0, 6) & "1" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item) item.Amount) * 100).ToString("0000000000000") & Space(36))
                Else
                    FileOut.WriteLine("1" & InvoicesCounter.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "527E" & Pair.Key.ToString("00") & Pair.Key.ToString("00") & InvoicesCounter.ToString.PadLeft(6, "0"c).Substring(0, 6) & "1" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item) item.Amount) * 100).ToString("0000000000000") & Space(36))
                End If
                For Each Inv In Pair.Value
                    ' Customer and invoice numbers are zero-padded to 7 digits. Dates are ddMMyy
                    ' and default to today. The amount in cents takes the first 11 characters of
                    ' its 11-digit form.
                    FileOut.WriteLine("2" & InvoicesCounter.ToString.PadLeft(5, "0"c).Substring(0, 5) & Inv.Orders(0).GetCustomer.CustomerNo.ToString("0000000").Substring(0, 7) & Inv.Orders(0).InvoiceNo.ToString("0000000").Substring(0, 7) & Inv.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("ddMMyy") & Inv.Orders(0).DueDate.GetValueOrDefault(Now).ToString("ddMMyy") & (Inv.Amount * 100).ToString("00000000000").Substring(0, 11) & Space(37))
                Next
                InvoicesCounter += 1
            Next
        End If
        If DebetInvoices.Count > 0 Then
            For Each Pair In DebetInvoices
                If Pair.Key = 1 Then
                    ' For code 1, the negative sum is multiplied by -100 so that it prints as
                    ' positive cents: a sum of -250.00 gives "0000000025000".
                    FileOut.WriteLine("1" & InvoicesCounter.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "530D0101" & InvoicesCounter.ToString.PadLeft(6, "0"c).Substring(0, 6) & "2" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item) item.Amount) * -100).ToString("0000000000000") & Space(36))
                Else
                    FileOut.WriteLine("1" & InvoicesCounter.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "527E" & Pair.Key.ToString("00") & Pair.Key.ToString("00") & InvoicesCounter.ToString.PadLeft(6, "0"c).Substring(0, 6) & "2" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item) item.Amount) * 100).ToString("0000000000000") & Space(36))
                End If
                For Each Inv In Pair.Value
                    ' Each negative invoice amount is negated the same way, so -80.00 gives
                    ' "00000008000".
                    FileOut.WriteLine("2" & InvoicesCounter.ToString.PadLeft(5, "0"c).Substring(0, 5) & Inv.Orders(0).GetCustomer.CustomerNo.ToString("0000000").Substring(0, 7) & Inv.Orders(0).InvoiceNo.ToString("0000000").Substring(0, 7) & Inv.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("ddMMyy") & Inv.Orders(0).DueDate.GetValueOrDefault(Now).ToString("ddMMyy") & (Inv.Amount * -100).ToString("00000000000").Substring(0, 11) & Space(37))
                Next
                InvoicesCounter += 1
            Next
        End If
        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' Writes a tab-separated ISO-8859-1 file. For each invoice it writes a KD customer record,
    ''' then an FH header, then one FL record per order line. The customer record is repeated for
    ''' every invoice, even when the customer number is the same.
    ''' </summary>
    Private Shared Function GothiaFinansToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal SetupFactoring As SetupFactoring) As String
        ' 0x0D - carriage return
        ' 0x0A - line feed (CR/LF)

        Dim InvoicesToSendKeys(InvoicesToSend.Count - 1) As Integer
        ' The keys are copied only to reach the first invoice's journal number for the file name.
        InvoicesToSend.Keys.CopyTo(InvoicesToSendKeys, 0)

        ' <CompanyName>_<ImportFileDate>_<GeneratedJournalID>
        Dim FileName As String = IO.Path.Combine(Path, Setup.SharedName & "_" & Now.ToString("MMddyyyy") & "_" & Right(InvoicesToSend(InvoicesToSendKeys(0)).Orders(0).AccountingJournalNo.ToString.PadLeft(2, "0"c), 2))

        ' The file name is the shared company name, the date as MMddyyyy and the last two journal
        ' digits, with no extension.
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))

        ' Kunde
        For Each KVP In InvoicesToSend
            Dim TextDebitor As New StringBuilder
            ' type of record
            TextDebitor.Append("KD")
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(SetupFactoring.ClientNo) ' customer id
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.CustomerNo)   ' customer number
            TextDebitor.Append(vbTab)            ' ,
            ' The organisation number loses spaces, "mva", "no" and "foretaksregisteret" after
            ' lowercasing, but it is not padded here.
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.CompanyNo.ToLower.Replace(" ", "").Replace("mva", "").Replace("no", "").Replace("foretaksregisteret", ""))    ' customer organization/personal number
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(vbTab)            ' department
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.Name)
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.MailingAddress)
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.MailingZip)
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.MailingCity)   ' name of city according to address
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.Telephone)  ' telephone nmbr 1
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.Phone)  ' telephone nmbr 2
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.Telefax)  ' Telex,fax,telegraph
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.Email)
            TextDebitor.Append(vbTab)            ' ,
            '<Land> Ref: countryTable, cIso An<3>
            '<Landens namn>  Ref: countryTable, cName An<25>

            If KVP.Value.Orders(0).GetCustomer.MailingCountry.ID = 0 Then
                TextDebitor.Append("NO")
                TextDebitor.Append(vbTab)            ' ,
                TextDebitor.Append("Norge")
            Else
                TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.MailingCountry.Alpha2)
                TextDebitor.Append(vbTab)            ' ,
                TextDebitor.Append(KVP.Value.Orders(0).GetCustomer.MailingCountry.Name)
            End If
            TextDebitor.Append(vbTab)            ' ,
            ' The credit limit is always written as 0.
            TextDebitor.Append(0)                 ' credit limit of debitor client

            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append(vbTab)            ' ,
            TextDebitor.Append("1")              ' creation method
            FileOut.WriteLine(TextDebitor)

            ' Immediately continue with record header invoice. Type of record must be FH
            ' All invoices that shall be accounted for in Galderel must follow the following standard 

            Dim TextHeader As New StringBuilder
            TextHeader.Append("FH")
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(SetupFactoring.ClientNo) ' customer id
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(KVP.Value.Orders(0).GetCustomer.CustomerNo)      ' customer number
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(KVP.Key)    ' invoice number
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(KVP.Value.Orders(0).KidCode)            ' customer reference   
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(KVP.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMdd"))   ' invoice date   
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(KVP.Value.Orders(0).DueDate.GetValueOrDefault(KVP.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now)).ToString("yyyyMMdd"))  ' client due date   
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(vbTab)               ' client due date number of days

            ' payed invoice number

            If KVP.Value.Amount < 0 Then ' Credit invoice
                ' For a credit invoice, the digits after "Ref. faktura " in each order's Info are
                ' collected once each and joined with commas. Two orders both reading "Ref.
                ' faktura 1234" give "1234". The pattern also matches when no digits follow, which
                ' adds an empty entry.
                Dim RefInvoices As New List(Of String)
                For Each Order In KVP.Value.Orders
                    Dim Regex As New Regex("Ref. faktura ([0-9]*)")
                    Dim Match As Match = Regex.Match(Order.Info)
                    If Match.Success Then
                        If Not RefInvoices.Contains(Match.Groups(1).Value) Then RefInvoices.Add(Match.Groups(1).Value)
                    End If
                Next
                TextHeader.Append(Join(RefInvoices.ToArray, ","))
            Else ' Payed invoice

            End If
            TextHeader.Append(vbTab)               ' ,

            TextHeader.Append(vbTab)               ' amount paid

            ' The amount in cents is written only for a domestic invoice. Currency invoices leave
            ' this field empty and carry the rate and the currency amount further along the line.
            If KVP.Value.Orders(0).ExchangeRate = Decimal.Zero Then
                TextHeader.Append((KVP.Value.Amount * 100).ToString("0")) ' invoice amount in cents
            End If
            TextHeader.Append(vbTab)               ' ,
            TextHeader.Append(vbTab)               ' Actual payment number


            ' The currency ID from GetCurrency is written only for a currency invoice. Domestic
            ' invoices write NOK in the next field.
            If KVP.Value.Orders(0).ExchangeRate <> Decimal.Zero Then TextHeader.Append(KVP.Value.Orders(0).GetCurrency.ID)   ' Currency code from Galderel Currency register
            TextHeader.Append(vbTab)   ' ,

            If KVP.Value.Orders(0).ExchangeRate = Decimal.Zero Then
                TextHeader.Append("NOK")
            Else
                TextHeader.Append(KVP.Value.Orders(0).CurrencyISO)   ' Currency code from Galderel Currency register
            End If

            TextHeader.Append(vbTab)   ' ,
            ' The line-count field is always 1, however many FL records follow.
            TextHeader.Append(1)       ' no of lines and ,
            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(KVP.Value.Orders(0).Employee.Name)  ' sign
            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(KVP.Value.Orders(0).YourRef)
            TextHeader.Append(vbTab)   ' ,
            ' The first order's ID goes into the paging-number field.
            TextHeader.Append(KVP.Value.Orders(0).ID)  ' paging number and ,

            TextHeader.Append(vbTab)   ' ,

            ' VAT and net amounts are written in cents with no decimals, so 12.345 becomes "1235".
            TextHeader.Append((KVP.Value.VatAmount * 100).ToString("0")) ' VAT value in cents and ,
            TextHeader.Append(vbTab)   ' ,

            TextHeader.Append((KVP.Value.NetAmount * 100).ToString("0")) ' Amount without VAT in cents and ,

            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(vbTab)   ' ,

            ' Both branches end with exactly one tab, so the delivery fields after them keep the
            ' same column for domestic and currency invoices.
            If KVP.Value.Orders(0).ExchangeRate <> Decimal.Zero Then
                TextHeader.Append((KVP.Value.Orders(0).ExchangeRate * 100).ToString("0")) ' exchange rate for the amount

                TextHeader.Append(vbTab)   ' ,

                ' For a currency invoice, the rate times 100 is followed by GetCurrencyValue of
                ' the invoice Amount, written as a whole number.
                TextHeader.Append(KVP.Value.Orders(0).GetCurrencyValue(KVP.Value.Amount).ToString("0")) ' Amount in the actual currency (if foreign currency), bigint (cents)
            Else
                TextHeader.Append(vbTab)   ' ,
            End If


            TextHeader.Append(vbTab)   ' ,

            ' The delivery address, zip and city come from the first order only.
            TextHeader.Append(KVP.Value.Orders(0).DeliveryAddress1)  ' delivery address
            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(KVP.Value.Orders(0).DeliveryZip)
            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(KVP.Value.Orders(0).DeliveryCity)
            TextHeader.Append(vbTab)   ' ,
            TextHeader.Append(vbTab)   ' delivery address

            TextHeader.Append(vbTab)   ' ,

            FileOut.WriteLine(TextHeader)
            ' The sequence runs across all orders of the invoice. Order A with two lines and order
            ' B with one line give 1, 2, 3.
            Dim LineSeq As Integer = 0
            For Each Order In KVP.Value.Orders

                For Each OrderLine In Order.OrderLines
                    LineSeq += 1 ' no. of invoice lines

                    Dim TextLine As New StringBuilder
                    TextLine.Append("FL")   ' Type of record must be FL (Client Invoice file line)
                    TextLine.Append(vbTab)  ' ,

                    TextLine.Append(SetupFactoring.ClientNo) ' customer id
                    TextLine.Append(vbTab)  ' ,

                    TextLine.Append(KVP.Key)  ' invoice number
                    TextLine.Append(vbTab)  ' ,

                    TextLine.Append(LineSeq)  ' invoice line sequence number
                    TextLine.Append(vbTab)  ' ,

                    ' The line text is the quantity with up to three decimals in 6 characters, the
                    ' description in 45 characters, " à " and the discounted net price in 10
                    ' characters. The price uses the "n" format of the current culture.
                    TextLine.Append(OrderLine.Count.ToString("0.###").PadLeft(6).Substring(0, 6) & " " & OrderLine.Description.PadRight(45).Substring(0, 45) & " à " & OrderLine.DiscountedNetPrice.ToString("n").PadLeft(10).Substring(0, 10))  ' Invoice line text
                    TextLine.Append(vbTab)  ' ,

                    ' The line net amount also uses the current culture's "n" format,
                    ' right-aligned in 15 characters.
                    TextLine.Append(OrderLine.NetAmount.ToString("n").PadLeft(15).Substring(0, 15))
                    FileOut.WriteLine(TextLine)
                Next
            Next

        Next
        FileOut.Close()

        Return FileName
    End Function
    ''' <summary>
    ''' Writes one tab-separated Windows-1252 line per invoice. The CustomerNo parameter fills one
    ''' fixed column, and the customer, dates and references come from the first order.
    ''' </summary>
    Private Shared Function HokasToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice), ByVal CustomerNo As String) As String
        Dim FileName As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        For Each Invoice In InvoicesToSend.Values
            FileOut.Write(Invoice.Orders(0).Customer.Name)
            'B2: Høkas  "Kundeinfo Navn"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).YourRef)
            'C2: Høkas  "Kundeinfo ref"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).Customer.MailingAddress)
            'D2: Høkas  "Kundeinfo Adress"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).Customer.MailingZip & " " & Invoice.Orders(0).Customer.MailingCity)
            'E2: Høkas  "Kundeinfo post/sted"
            FileOut.Write(ControlChars.Tab)
            ' The dates are converted with CDate from the first order's nullable values and
            ' written as dd.MM.yyyy.
            FileOut.Write(CDate(Invoice.Orders(0).InvoiceDate).ToString("dd.MM.yyyy"))
            'F2: Høkas  "Fakturainfo Fakt. dato"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(CDate(Invoice.Orders(0).DueDate).ToString("dd.MM.yyyy"))
            'G2: Høkas  "Fakturainfo Forfallsdato"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).Employee.Name)
            'H2: Høkas  "Fakturainfo Initialer"
            FileOut.Write(ControlChars.Tab)
            ' The "0.00" format follows the current culture, so the decimal separator can be a
            ' comma.
            FileOut.Write(Invoice.VatAmount.ToString("0.00"))
            'I2: Høkas  "Fakturainfo MVA"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.NetAmount.ToString("0.00"))
            'J2: Høkas  "Fakturainfo Netto"
            FileOut.Write(ControlChars.Tab)
            ' The gross column is NetAmount plus VatAmount, not Amount.
            FileOut.Write((Invoice.NetAmount + Invoice.VatAmount).ToString("0.00"))
            'K2: Høkas  "Fakturainfo Brutto"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).Reference)
            'L2: Høkas  "Fakt. tittel/merknader"
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(CustomerNo)
            'M2: Høkas Customer number
            FileOut.Write(ControlChars.Tab)
            ' The two tabs in a row leave an empty column before the invoice number, and the pair
            ' further down does the same before the KID.
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).InvoiceNo)
            'O2: Fakturanummer
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Invoice.Orders(0).Customer.CustomerNo)
            'P2: Kundenummer
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(ControlChars.Tab)
            FileOut.WriteLine(Invoice.Orders(0).KidCode)
            'R2: Høkas KID
        Next

        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' Writes one fixed-width Windows-1252 record per invoice, in the field order listed below.
    ''' Each value is padded and then cut to its width.
    ''' </summary>
    Private Shared Function IkasToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice)) As String
        'Kunde 
        'Posisjoner		Lengde		Format		Obligatorisk felt		Innhold i feltene	
        '1-6		6		Npad		X		Kundenr fra Galderel		D13
        '7-12		6		Npad		X		Fakturanr fra Galderel		D11
        '13-27		15		A				Blank	D:9-11	
        '28-57		30		A		X		Fakturamottaker (navn)	D10	Kunde
        'Delfaktura				
        '1-6		6		Npad		X		Kundenr fra Galderel		D13
        '7-12		6		Npad		X		Fakturanr fra Galderel		D11
        ' 13-57		 45		 A		 X		Blank
        'Faktura				
        '58-87		30		A		 X		Adresselinje 1 (fra kunde)		D12
        '88-117		30		A		 X		Adresselinje 2 (fra kunde)		D12
        '118-121		4		Npad				Blank
        '122-151		30		A				Blank
        '152-162		11		Npad				Kundenr+orgnr (fra kundekort)	D8
        '163-172		10		Npad		 X		Telefon (fra kundekort)		D14
        '173-182		10		Npad				Mobilnr (fra kortt)		D15
        '183-188		6		Npad		 X		Fakturadato (fra fakturadagb.)	D15
        '189-194		6		Npad		 X		Forfallsdato (fra fakturadadb.)	D16
        '195-198		4		Npad		 X		=0000	D17
        '199-208		10		Npad N2		X		Fakturabeløp	D18
        '209-238		30		X		 X		Vår ref N.N.	D19
        '239-244				X			Blank
        '245-247		3		A		 X		Init til sgb. eller blank	D22
        '248-277		30		A				Deres ref (fra fakt.kort)	D6
        '277		1		A				Kid-nr (fra kundekort)	D20

        Dim FileName As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        For Each Invoice In InvoicesToSend.Values

            ' Numbers are zero-padded to 6 and the leftmost 6 characters are kept, so customer
            ' 1234567 is written as "123456".
            FileOut.Write(Invoice.Orders(0).Customer.CustomerNo.ToString("000000").Substring(0, 6))
            FileOut.Write(Invoice.Orders(0).InvoiceNo.ToString("000000").Substring(0, 6))
            FileOut.Write(Space(15))
            FileOut.Write(Invoice.Orders(0).Customer.Name.PadRight(30).Substring(0, 30))
            FileOut.Write(Invoice.Orders(0).Customer.MailingAddress.PadRight(30).Substring(0, 30))
            FileOut.Write(Invoice.Orders(0).Customer.MailingAddress2.PadRight(30).Substring(0, 30))
            ' Only the first four characters of the zip code are kept.
            FileOut.Write(Invoice.Orders(0).Customer.MailingZip.PadRight(4).Substring(0, 4))
            FileOut.Write(Invoice.Orders(0).Customer.MailingCity.PadRight(30).Substring(0, 30))
            FileOut.Write(Invoice.Orders(0).Customer.CompanyNo.PadRight(11).Substring(0, 11))
            FileOut.Write(Invoice.Orders(0).Customer.Telephone.PadRight(10).Substring(0, 10))
            FileOut.Write(Invoice.Orders(0).Customer.Phone.PadRight(10).Substring(0, 10))
            FileOut.Write(CDate(Invoice.Orders(0).InvoiceDate).ToString("ddMMyy"))
            FileOut.Write(CDate(Invoice.Orders(0).DueDate).ToString("ddMMyy"))
            FileOut.Write("0000")
            ' The gross amount in cents takes 10 characters, with a leading minus for negatives:
            ' 1500.00 gives "0000150000" and -1500.00 gives "-000150000".
            FileOut.Write(((Invoice.NetAmount + Invoice.VatAmount) * 100).ToString("0000000000;-000000000"))
            FileOut.Write(Invoice.Orders(0).Reference.PadRight(30).Substring(0, 30))
            ' These six spaces fill the blank field before the initials.
            FileOut.Write("      ")
            ' The first three characters of the employee name act as the initials.
            FileOut.Write(Invoice.Orders(0).Employee.Name.PadRight(3).Substring(0, 3))
            FileOut.Write(Invoice.Orders(0).YourRef.PadRight(30).Substring(0, 30))
            ' The record ends with the KID in 25 characters and a line break.
            FileOut.WriteLine(Invoice.Orders(0).KidCode.PadRight(25).Substring(0, 25))
        Next

        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' Writes a semicolon-separated Windows-1252 file with one HEADER line per order, not per
    ''' invoice, each followed by one ROW line per order line.
    ''' </summary>
    Private Shared Function IFSToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice)) As String

        ' Visma IOP (Integrated Office Platform) Import Guide
        'IOP FINANS IMPORT FILE EXAMPLE

        Dim Setup As New Globalization.NumberFormatInfo
        ' This local number format prints a point as the decimal separator with no grouping, so
        ' 2.5 is written as "2.5" in any culture.
        Setup.NumberDecimalDigits = 2
        Setup.NumberDecimalSeparator = "."
        Setup.NumberGroupSeparator = String.Empty
        Setup.NegativeSign = "-"

        Dim FileName As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        For Each Invoice In InvoicesToSend.Values
            For Each Order In Invoice.Orders
                FileOut.Write("HEADER") '1-line header
                FileOut.Write(";")
                ' The count is always 1, as each order forms its own header block.
                FileOut.Write("1") ' Defines number of invoices in this file
                FileOut.Write(";")
                FileOut.Write("MAD") ' Register ID (This value should be MAD)
                FileOut.Write(";")
                FileOut.Write(Order.Customer.CustomerNo)
                FileOut.Write(";")
                FileOut.Write(Order.Customer.Name) ' AL_Debt (AL_Name) text
                FileOut.Write(";")
                FileOut.Write(Order.Customer.MailingAddress) ' AL_Debt (AL_Ad1) text
                FileOut.Write(";")
                FileOut.Write(Order.Customer.MailingAddress2) ' AL_Debt (AL_Ad2) text
                FileOut.Write(";")
                FileOut.Write(Order.Customer.MailingZip) ' AL_Debt (AL_PNo) text
                FileOut.Write(";")
                FileOut.Write(Order.Customer.MailingCity) ' AL_Debt (AL_PAd)
                FileOut.Write(";")
                FileOut.Write(Order.YourRef) ' AL_Debt (AL_CRe)
                FileOut.Write(";")
                FileOut.Write("BU") ' AL_TTp 
                FileOut.Write(";")
                FileOut.Write(Order.Reference) ' AL_TTx
                FileOut.Write(";")
                FileOut.Write(Order.OrderDate.ToString("yyyyMMdd")) ' 4 AL_TDt 
                FileOut.Write(";")
                ' The order ID, not the invoice number, identifies the transaction in the header.
                FileOut.Write(Order.ID) ' 5 AL_TNo 
                FileOut.Write(";")
                FileOut.Write("NO") ' 6 AL_Ctr 
                FileOut.Write(";")
                FileOut.Write(";") ' 7 
                FileOut.Write(";") ' 8 
                FileOut.Write(";") ' 9 
                FileOut.Write(";") ' 10 AL_Dim4
                FileOut.Write(";") ' 11 AL_Dim5 
                FileOut.Write(";") ' 12 AL_Dim6
                FileOut.Write(";") ' 13 AL_Dim7
                FileOut.Write(";") ' 14 AL_SDe
                FileOut.Write(";") ' 15 AL_EDe 
                FileOut.Write(";") ' 16 AL_Inf 
                FileOut.Write(";") ' 17 AL_LRefs
                FileOut.Write(";") ' 18 AL_LType (AL_LRes)
                FileOut.Write(";") ' 19 AL_LNo 
                FileOut.WriteLine(";")
                ' ROW sequence numbers start at 2, after the header, while AL_No starts at 1.
                ' Three lines give the pairs 2/1, 3/2 and 4/3.
                For I As Integer = 0 To Order.OrderLines.Count - 1
                    FileOut.Write("ROW")
                    FileOut.Write(";")
                    FileOut.Write(I + 2) ' Sequence order must start by 2
                    FileOut.Write(";")
                    FileOut.Write(I + 1) 'AL_No
                    FileOut.Write(";")
                    FileOut.Write(Order.OrderLines(I).ArticleNo) ' AL_VId
                    FileOut.Write(";")
                    ' "0.##" keeps up to two decimals, so 3.456 becomes "3.46" and 2 becomes "2".
                    FileOut.Write(Order.OrderLines(I).Count.ToString("0.##", Setup)) ' AL_Qty
                    FileOut.Write(";")
                    FileOut.Write(Order.OrderLines(I).Discount.ToString("0.##", Setup)) ' AL_Dsc
                    FileOut.Write(";")
                    FileOut.Write(Order.OrderLines(I).Info)
                    FileOut.Write(";")
                    FileOut.WriteLine(Order.OrderDate.ToString("yyyyMMdd")) ' AL_Del
                Next
            Next
        Next
        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' Builds fixed-width lines by placing values into strings of spaces with the Mid statement. An
    ''' "A" customer record of 438 characters is written once per customer ID, and an "F" invoice
    ''' record of 196 characters for each invoice. Mid with a length replaces at most that many
    ''' characters and never lengthens the line, so longer values are cut.
    ''' </summary>
    Private Shared Function PredatorToDisk(ByVal Path As String, ByVal InvoicesToSend As Dictionary(Of Integer, Invoice)) As String
        Dim FileName As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        Dim CustomerImported As New List(Of Integer)
        For Each Invoice In InvoicesToSend.Values
            ' Customers are tracked by ID rather than customer number, and the customer record is
            ' placed just before that customer's first invoice.
            If Not CustomerImported.Contains(Invoice.Orders(0).GetCustomer.ID) Then
                CustomerImported.Add(Invoice.Orders(0).GetCustomer.ID)
                'Customer
                Dim Line As String = Space(438)
                ' Without a length, Mid replaces as many characters as the value holds, so "A"
                ' fills only position 1.
                Mid(Line, 1) = "A"
                ' The customer number is zero-padded to 9 and fills positions 2 to 10.
                Mid(Line, 2) = Invoice.Orders(0).GetCustomer.CustomerNo.ToString.PadLeft(9, "0"c)
                Mid(Line, 44, 30) = Invoice.Orders(0).GetCustomer.Name
                Mid(Line, 74, 30) = Invoice.Orders(0).GetCustomer.MailingAddress
                Mid(Line, 104, 30) = Invoice.Orders(0).GetCustomer.MailingAddress2
                Mid(Line, 204, 7) = Invoice.Orders(0).GetCustomer.MailingZip
                Mid(Line, 211, 30) = Invoice.Orders(0).GetCustomer.MailingCity
                ' Up to 11 digits of the organisation number go to position 241.
                Mid(Line, 241, 11) = UBL.GetOnlyDigits(Invoice.Orders(0).GetCustomer.CompanyNo)
                Mid(Line, 252, 10) = Invoice.Orders(0).GetCustomer.Telephone
                Mid(Line, 262, 10) = Invoice.Orders(0).GetCustomer.Phone
                ' When the customer has no Alpha2 country code, NO is written instead.
                Mid(Line, 282, 2) = If(Invoice.Orders(0).GetCustomer.MailingCountry.Alpha2 <> String.Empty, Invoice.Orders(0).GetCustomer.MailingCountry.Alpha2, "NO")
                Mid(Line, 284, 39) = Invoice.Orders(0).GetCustomer.Email
                Mid(Line, 323, 30) = Invoice.Orders(0).GetCustomer.Contact
                Dim OnlyDigits As String = UBL.GetOnlyDigits(Invoice.Orders(0).GetCustomer.CompanyNo)
                ' "B" is written only when the organisation number has exactly nine digits. "987
                ' 654 321" gets it; an 11-digit number does not.
                If OnlyDigits.Length = 9 Then Mid(Line, 356, 1) = "B"
                Mid(Line, 372, 3) = Invoice.Orders(0).GetCustomer.Currency.ISO
                FileOut.WriteLine(Line)
            End If
            Dim Line1 As String = Space(196)
            Mid(Line1, 1) = "F"
            ' The invoice number is left-aligned in 9 characters with trailing spaces, not
            ' zero-padded.
            Mid(Line1, 2, 9) = Invoice.Orders(0).InvoiceNo.ToString
            Mid(Line1, 11, 8) = Invoice.Orders(0).InvoiceDate.Value.ToString("yyyyMMdd")
            Mid(Line1, 19, 8) = Invoice.Orders(0).DueDate.Value.ToString("yyyyMMdd")
            Mid(Line1, 27, 4) = "0700"
            ' Reference and employee name are filled only for an invoice made of a single order.
            If Invoice.Orders.Count = 1 Then
                Mid(Line1, 41, 30) = Invoice.Orders(0).Reference
                Mid(Line1, 91, 15) = Invoice.Orders(0).Employee.Name
            End If
            ' A domestic invoice writes Amount in cents. A currency invoice instead adds
            ' GetCurrencyValue over every order and writes that sum in cents.
            If Invoice.Orders(0).ExchangeRate = Decimal.Zero Then ' NOK faktura
                Mid(Line1, 31, 10) = (Invoice.Amount * 100).ToString("0000000000;-000000000")
            Else
                Dim InvoiceInNOK As Decimal = Decimal.Zero
                For Each o In Invoice.Orders
                    InvoiceInNOK += o.GetCurrencyValue(o.Amount)
                Next
                Mid(Line1, 31, 10) = (InvoiceInNOK * 100).ToString("0000000000;-000000000")
                Mid(Line1, 157, 3) = Invoice.Orders(0).CurrencyISO ' Currency code ISO 4217
                Dim CurCode As Decimal = Decimal.Zero
                ' The rate field is the invoice amount divided by the summed value, times 1000000.
                ' An amount of 100 against a sum of 1050 gives "0000095238". A zero sum leaves the
                ' field at zeros instead of dividing.
                If InvoiceInNOK <> Decimal.Zero Then CurCode = (Invoice.Amount / InvoiceInNOK) * 1000000
                Mid(Line1, 160, 10) = (CurCode).ToString("0000000000") ' "1-1000000 kursen for å veksle den betalte/kreditere fakturaen")
            End If
            ' The KID takes positions 106 to 130.
            Mid(Line1, 106, 25) = Invoice.Orders(0).KidCode

            'value 0 or blank for pay. term 30 days
            '3 pay. term 60 nd
            '4 pay. term 30 nd
            Dim IsExcludeFromReminder As Boolean = False
            For Each Order In Invoice.Orders
                If Order.ExcludeReminders Then
                    IsExcludeFromReminder = True
                    Exit For
                End If
            Next
            If Invoice.Orders(0).GetCustomer.ExcludeReminders OrElse IsExcludeFromReminder Then
                Mid(Line1, 170, 3) = "614" 'Betalingsbet.sperret, (minus = nødvendig purrevarsel)
            End If

            FileOut.WriteLine(Line1)
        Next
        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' Writes one tab-separated Windows-1252 line per deposit. The line holds the given customer
    ''' number, the invoice number, the invoice date, the deposit date, the paying customer and the
    ''' amount.
    ''' </summary>
    Private Shared Function HokasDepositsToDisk(ByVal Path As String, ByVal Deposits As SmartList(Of Deposit), ByVal CustomerNo As String) As String
        ' This local format gives a point as the decimal separator with no grouping for the amount
        ' column.
        Dim Setup As New Globalization.NumberFormatInfo
        Setup.NumberDecimalDigits = 2
        Setup.NumberDecimalSeparator = "."
        Setup.NumberGroupSeparator = String.Empty
        Setup.NegativeSign = "-"

        Dim FileName As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & "-Innbetalinger.txt")
        Dim FileOut As New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        For Each Deposit In Deposits
            FileOut.Write(CustomerNo)
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Deposit.InvoiceNo)
            FileOut.Write(ControlChars.Tab)
            ' Each deposit runs its own SmartList query, filtered on the deposit's invoice number,
            ' to find the invoice date.
            Dim Invoices As New SmartList(Of Order)("Ordertype=2 and InvoiceNo=" & Deposit.InvoiceNo)
            ' When no order is found or it has no invoice date, the deposit date is written in
            ' both date columns.
            If Invoices.Count > 0 AndAlso Invoices(0).InvoiceDate IsNot Nothing Then
                FileOut.Write(Invoices(0).InvoiceDate.Value.ToString("dd.MM.yy"))
            Else
                FileOut.Write(Deposit.DepositDate.ToString("dd.MM.yy"))
            End If
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Deposit.DepositDate.ToString("dd.MM.yy"))
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Deposit.Customer.Name)
            FileOut.Write(ControlChars.Tab)
            FileOut.Write(Deposit.Customer.CustomerNo)
            FileOut.Write(ControlChars.Tab)
            ' The amount uses the local format, so -1234.5 is written as "-1234.50".
            FileOut.WriteLine(Deposit.Amount.ToString("0.00", Setup))
        Next

        FileOut.Close()
        Return FileName
    End Function
    ''' <summary>
    ''' A PrintDocument that draws the factoring invoices as a table across as many pages as needed.
    ''' Its fields carry the table position, page number and running total from one OnPrintPage call
    ''' to the next.
    ''' </summary>
    Private Class FactoringPrintDocument
        Inherits Printing.PrintDocument

        Public Sub New(ByVal InvoicesToSend As List(Of Invoice), ByVal setup As Setup)
            mInvoicesToSend = InvoicesToSend
            mSetup = setup
        End Sub

        Private mInvoicesToSend As List(Of Invoice)
        Private mSetup As Setup
        ''' <summary>
        ''' Index of the next invoice to draw. The next page resumes here when a page fills up.
        ''' </summary>
        Private mCurrentPos As Integer
        Private mCurrentPageNo As Integer
        ''' <summary>
        ''' Running sum of Amount over the drawn rows, printed on the last page.
        ''' </summary>
        Private mTotal As Decimal

        ''' <summary>
        ''' Resetting the counters here lets the same document be printed again from the first row.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mTotal = Decimal.Zero
            mCurrentPos = 0
            mCurrentPageNo = 0
            ' Uses the printer's own A4 paper size if it lists one. Otherwise it creates an A4
            ' size of 827 by 1169 hundredths of an inch, and sets RawKind so that Kind reports A4
            ' to FactoringGetPDF.
            If Me.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
                For Each PaperSize As Printing.PaperSize In Me.PrinterSettings.PaperSizes
                    If PaperSize.Kind = Printing.PaperKind.A4 Then
                        Me.DefaultPageSettings.PaperSize = PaperSize
                        Exit For
                    End If
                Next
                If Me.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then 'Hvis A4 ikke er i lista, bruk ustklippet A4
                    DefaultPageSettings.PaperSize = New Printing.PaperSize("A4", 827, 1169)
                    DefaultPageSettings.PaperSize.RawKind = Printing.PaperKind.A4
                End If
            End If
            ' Forced portrait, so the column offsets below fit the A4 width.
            If DefaultPageSettings.Landscape = True Then DefaultPageSettings.Landscape = False
            MyBase.OnBeginPrint(e)
        End Sub
        Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            'PrintPreviewVersion
            If Me.PrintController.IsPreview Then e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
            If mSetup Is Nothing Then mSetup = New Setup()
            Dim Logo As Image = mSetup.Logo
            Dim Center As New System.Drawing.StringFormat
            Center.Alignment = StringAlignment.Center
            Center.FormatFlags = System.Drawing.StringFormatFlags.NoWrap
            Dim Right As New System.Drawing.StringFormat
            Right.Alignment = StringAlignment.Far
            Right.FormatFlags = 0
            Dim YPos As Integer = 50
            Dim DateYPos As Integer
            Dim XPos As Integer = 50
            ' Despite its name, XWidth is used as the right edge, and every column is placed
            ' relative to it; the amount column runs from XWidth-100 to XWidth.
            Dim XWidth As Integer = e.PageSettings.PrintableArea.Width - 50
            Dim Bottom As Single = e.PageSettings.PrintableArea.Height - 50
            Dim Font As New Font("Arial", 10)
            Dim LogoHeight As Integer = 80
            If Logo IsNot Nothing Then
                ' The logo is scaled to 80 units high with its aspect ratio kept. If that makes it
                ' wider than 280, the width is set to 260 and the height recomputed, so a 400x100
                ' logo becomes 260x65. It is centred between XPos and XWidth.
                Dim LogoWidth As Integer = (LogoHeight * Logo.Width) / Logo.Height
                If LogoWidth > 280 Then
                    LogoWidth = 260
                    LogoHeight = (LogoWidth * Logo.Height) / Logo.Width
                End If
                Dim LogoXPos As Integer = ((XWidth - XPos) / 2) - (LogoWidth / 2) + XPos
                e.Graphics.DrawImage(Logo, New RectangleF(LogoXPos, YPos, LogoWidth, LogoHeight))
                YPos += LogoHeight
            End If
            'MailingAddress
            e.Graphics.DrawString(mSetup.Name, Font, Brushes.Black, New System.Drawing.RectangleF(XPos, YPos, XWidth, Font.GetHeight(e.Graphics)), Center)
            YPos = YPos + Font.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, Font, Brushes.Black, New System.Drawing.RectangleF(XPos, YPos, XWidth, Font.GetHeight(e.Graphics)), Center)
            YPos = YPos + Font.GetHeight(e.Graphics)
            e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, Font, Brushes.Black, New System.Drawing.RectangleF(XPos, YPos, XWidth, Font.GetHeight(e.Graphics)), Center)
            YPos = YPos + Font.GetHeight(e.Graphics)
            e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, Font, Brushes.Black, New System.Drawing.RectangleF(XPos, YPos, XWidth, Font.GetHeight(e.Graphics)), Center)
            YPos = YPos + Font.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XWidth, YPos)
            YPos = YPos + 1
            ' Remembered so the page number can be drawn later on the same line as the date, at
            ' the right.
            DateYPos = YPos
            e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), Font, Brushes.Black, XPos, YPos)
            YPos = YPos + Font.GetHeight(e.Graphics) + 10
            e.Graphics.DrawString("Fakturaer til factoring", New Font("Arial", 15), Brushes.Black, New RectangleF(XPos, YPos, XWidth, New Font("Arial", 15).Height), Center)
            YPos = YPos + New Font("Arial", 15).GetHeight(e.Graphics) + 10
            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XWidth, YPos)
            YPos = YPos + 5
            e.Graphics.DrawString("Kundenr.", Font, Brushes.Black, New System.Drawing.RectangleF(XPos, YPos, 70, Font.GetHeight(e.Graphics)))
            ' The name column runs from XPos+80 to XWidth-370, where the invoice number column
            ' starts.
            e.Graphics.DrawString("Navn", Font, Brushes.Black, New System.Drawing.RectangleF(XPos + 80, YPos, XWidth - XPos - 80 - 370, Font.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Fakturanr.", Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 370, YPos, 70, Font.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Dato", Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 300, YPos, 100, Font.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Forfall", Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 200, YPos, 100, Font.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Beløp", Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 100, YPos, 100, Font.GetHeight(e.Graphics)), Right)

            YPos = YPos + Font.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XWidth, YPos)
            YPos = YPos + 5
            ' A row is drawn only while YPos+15 stays above Bottom. Otherwise the loop stops and
            ' mCurrentPos keeps the next invoice for the following page.
            While mCurrentPos < mInvoicesToSend.Count
                If YPos + 15 < Bottom Then
                    e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).Customer.CustomerNo, Font, Brushes.Black, New System.Drawing.RectangleF(XPos, YPos, 70, Font.Height), Right)
                    e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).Customer.Name, Font, Brushes.Black, New System.Drawing.RectangleF(XPos + 80, YPos, XWidth - XPos - 80 - 370, Font.Height))
                    e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).InvoiceNo, Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 370, YPos, 70, Font.Height))
                    ' Dates are read with .Value and printed in the current culture's short date
                    ' format.
                    e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).InvoiceDate.Value.ToShortDateString, Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 300, YPos, 100, Font.Height))
                    e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).DueDate.Value.ToShortDateString, Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 200, YPos, 100, Font.Height))
                    e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Amount.ToString("n"), Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 100, YPos, 100, Font.Height), Right)

                    YPos = YPos + Font.GetHeight(e.Graphics)
                    mTotal += mInvoicesToSend(mCurrentPos).Amount
                    mCurrentPos += 1
                Else
                    Exit While
                End If
            End While
            e.Graphics.DrawLine(Pens.Black, XPos, YPos, XWidth, YPos)
            YPos = YPos + 5
            ' The total is printed only once every invoice has been drawn. Otherwise HasMorePages
            ' makes PrintDocument call this method again, and that page repeats the header block.
            If mCurrentPos >= mInvoicesToSend.Count Then
                e.Graphics.DrawString("Totalt", Font, Brushes.Black, XWidth - 200, YPos)
                e.Graphics.DrawString(mTotal.ToString("n"), Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 100, YPos, 100, Font.GetHeight(e.Graphics)), Right)

                YPos = YPos + Font.GetHeight(e.Graphics)
                e.HasMorePages = False
            Else
                e.HasMorePages = True
            End If
            ' The page count is known only on the last page. Three pages print "Side 1", "Side 2"
            ' and then "Side 3 av 3".
            mCurrentPageNo += 1
            If e.HasMorePages Then
                e.Graphics.DrawString("Side " & mCurrentPageNo, Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 150, DateYPos, 150, Font.Height), Right)
            Else
                e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, Font, Brushes.Black, New System.Drawing.RectangleF(XWidth - 150, DateYPos, 150, Font.Height), Right)
            End If
            MyBase.OnPrintPage(e)
        End Sub
    End Class
End Class
