' Turns grouped orders and customer deposits into export files for outside collection and
' factoring services, then delivers the files and returns a status message in Norwegian.
' GenerateReminders and SendToFactoring first merge orders by invoice number into private Invoice
' objects. They then choose an output folder (the accounting journal path, created if missing,
' else the temp folder), call one ...ToDisk writer for the configured layout, and send the
' returned paths by FTP upload, by a StoreFile call or by e-mail. Each writer opens its own file,
' writes its records in one pass over the invoices, closes the file and returns its full path.
' FactoringPrintDocument draws an A4 invoice list, which FactoringGetPDF captures through a
' preview controller and turns into a PDF attachment. GenerateDeposits follows the same
' folder-then-write-then-send pattern for customer payments.
Imports System.ComponentModel
Imports System.IO
Imports System.Collections.Generic
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports C1.C1Pdf
Imports PELLANOR
Imports PELLANOR.no.galderel.webservices
Imports PELLANOR.no.galderel.localhost
Imports JSWC
Imports JSWC.Common
Imports System.Xml.Serialization
Imports System.Drawing.Text
Imports System.Drawing

Public Class ElectronicReminders

  ''' <summary>
  ''' Chooses the collection export layout read by GenerateReminders and GenerateDeposits. Callers
  ''' test with &gt; None, so zero turns exporting off and any other value selects the matching
  ''' writer branch.
  ''' </summary>
  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum ReminderFormat
    None = 0
    Hokas = 1
    Ikas = 2
    IFS = 3
    Predator = 4
  End Enum

  ''' <summary>
  ''' Holds every order that shares one invoice number, so the writers can emit one record per
  ''' invoice. The constructor seeds Orders with the first order, so Orders(0) is present for each
  ''' Invoice built in this class. Writers read customer, dates, currency and KID from that first
  ''' order.
  ''' </summary>
  Private Class Invoice
    Public Orders As List(Of Order)
    Public Sub New(Order As Order)
      Orders = New List(Of Order)
      Orders.Add(Order)
    End Sub

    ''' <summary>
    ''' Adds NetAmount over all grouped orders, so an invoice made of several orders reports their
    ''' combined value. VatAmount and Amount below use the same loop over their own order fields.
    ''' </summary>
    Public ReadOnly Property NetAmount As Decimal
      Get
        Dim There_Is_Only_One_Currently_Hahaha As Decimal = Decimal.Zero
        For Each Order As Order In Orders
          There_Is_Only_One_Currently_Hahaha += Order.NetAmount
        Next
        Return There_Is_Only_One_Currently_Hahaha
      End Get
    End Property

    Public ReadOnly Property VatAmount As Decimal
      Get
        Dim There_Is_Only_One_Currently_Hahaha As Decimal = Decimal.Zero
        For Each Order As Order In Orders
          There_Is_Only_One_Currently_Hahaha += Order.VatAmount
        Next
        Return There_Is_Only_One_Currently_Hahaha
      End Get
    End Property

    ''' <summary>
    ''' Amount is the figure most writers use for sign tests, credit-note detection and totals. An
    ''' invoice whose two orders have amounts 800 and 450 returns 1250.
    ''' </summary>
    Public ReadOnly Property Amount As Decimal
      Get
        Dim There_Is_Only_One_Currently_Hahaha As Decimal = Decimal.Zero
        For Each Order As Order In Orders
          There_Is_Only_One_Currently_Hahaha += Order.Amount
        Next
        Return There_Is_Only_One_Currently_Hahaha
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Print document that lays out the factoring invoice list on A4 pages. The fields below carry
  ''' the list position, the running total and the page count from one OnPrintPage call to the next.
  ''' </summary>
  Private Class FactoringPrintDocument
    Inherits PrintDocument

    Private mInvoicesToSend As List(Of Invoice)
    Private mSetup As Setup
    ''' <summary>
    ''' Index of the next invoice to print. OnPrintPage advances it row by row, so after a page
    ''' break the next page resumes where the previous one stopped.
    ''' </summary>
    Private mCurrentPos As Integer
    Private mCurrentPageNo As Integer
    ''' <summary>
    ''' Running sum of the printed invoice amounts. It is drawn as the grand total only on the page
    ''' that prints the last row.
    ''' </summary>
    Private mTotal As Decimal

    Public Sub New(InvoicesToSend As List(Of Invoice), setup As Setup)
      mInvoicesToSend = InvoicesToSend
      mSetup = setup
    End Sub

    ''' <summary>
    ''' Resets the paging state so a repeated Print starts again from the first invoice with a zero
    ''' total, then forces portrait A4 before the base class raises its event.
    ''' </summary>
    Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
      mTotal = Decimal.Zero
      mCurrentPos = 0
      mCurrentPageNo = 0
      ' Prefers an A4 size reported by the printer. PaperSize dimensions are in hundredths of an
      ' inch, so the fallback of 827 by 1169 is A4 built by hand when the printer lists no A4
      ' size.
      If DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
        For Each ps As PaperSize In Me.PrinterSettings.PaperSizes
          If ps.Kind = PaperKind.A4 Then
            DefaultPageSettings.PaperSize = ps
            Exit For
          End If
        Next
        If DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
          DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
          ' RawKind 9 is the numeric value of PaperKind.A4, so later Kind checks and the PDF page
          ' created in FactoringGetPDF see A4.
          DefaultPageSettings.PaperSize.RawKind = 9
        End If
      End If
      If DefaultPageSettings.Landscape Then
        DefaultPageSettings.Landscape = False
      End If
      MyBase.OnBeginPrint(e)
    End Sub

    Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
      ' Preview graphics start at the physical page corner, while printer graphics start at the
      ' hard margin. Shifting the preview by the hard margins makes it match a real printout.
      If Me.PrintController.IsPreview Then
        e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
      End If
      ' A missing setup is replaced by a new Setup, so the header lines below can read its fields
      ' without a null check.
      If mSetup Is Nothing Then
        mSetup = New Setup
      End If
      Dim Logo As Image = mSetup.Logo
      Dim CenterFormat As New StringFormat
      CenterFormat.Alignment = StringAlignment.Center
      CenterFormat.FormatFlags = StringFormatFlags.NoWrap
      Dim RightFormat As New StringFormat
      RightFormat.Alignment = StringAlignment.Far
      RightFormat.FormatFlags = 0
      Dim PrintFont As New Font("Arial", 10)
      ' Layout runs in page units, starting 50 from the top and both sides. Y moves down after
      ' each drawn line, and PageTop records where the body starts so the page label can be drawn
      ' there after the rows are known.
      Dim Y As Integer = 50
      Dim PageTop As Integer
      Dim LeftMargin As Integer = 50
      Dim RightMargin As Integer = CInt(e.PageSettings.PrintableArea.Width - 50)
      Dim BottomMargin As Single = e.PageSettings.PrintableArea.Height - 50
      Dim LogoHeight As Integer = 80
      ' The logo is scaled to a height of 80. If that makes it wider than 280, the width is set to
      ' 260 and the height recomputed: a 400 by 100 image gives 320, so it becomes 260 by 65. The
      ' result is centred between the margins.
      If Logo IsNot Nothing Then
        Dim LogoWidth As Integer = CInt(LogoHeight * Logo.Width / Logo.Height)
        If LogoWidth > 280 Then
          LogoWidth = 260
          LogoHeight = CInt(LogoWidth * Logo.Height / Logo.Width)
        End If
        Dim LogoLeft As Integer = CInt((RightMargin - LeftMargin) / 2 - LogoWidth / 2 + LeftMargin)
        e.Graphics.DrawImage(Logo, New RectangleF(LogoLeft, Y, LogoWidth, LogoHeight))
        Y += LogoHeight
      End If
      ' Company header of name, mailing address, phone and fax, and organisation number, each
      ' centred on its own line of PrintFont height.
      e.Graphics.DrawString(mSetup.Name, PrintFont, Brushes.Black, New RectangleF(LeftMargin, Y, RightMargin, PrintFont.GetHeight(e.Graphics)), CenterFormat)
      Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
      e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, PrintFont, Brushes.Black, New RectangleF(LeftMargin, Y, RightMargin, PrintFont.GetHeight(e.Graphics)), CenterFormat)
      Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
      e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, PrintFont, Brushes.Black, New RectangleF(LeftMargin, Y, RightMargin, PrintFont.GetHeight(e.Graphics)), CenterFormat)
      Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
      e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, PrintFont, Brushes.Black, New RectangleF(LeftMargin, Y, RightMargin, PrintFont.GetHeight(e.Graphics)), CenterFormat)
      Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
      e.Graphics.DrawLine(Pens.Black, LeftMargin, Y, RightMargin, Y)
      Y += 1
      PageTop = Y
      ' The print timestamp and the title follow the rule. The title uses a 15 pt font, so that
      ' font's own height sets the gap below it.
      e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), PrintFont, Brushes.Black, LeftMargin, Y)
      Y = CInt(Y + (PrintFont.GetHeight(e.Graphics) + 10))
      e.Graphics.DrawString("Fakturaer til factoring", New Font("Arial", 15), Brushes.Black, New RectangleF(LeftMargin, Y, RightMargin, New Font("Arial", 15).Height), CenterFormat)
      Y = CInt(Y + (New Font("Arial", 15).GetHeight(e.Graphics) + 10))
      e.Graphics.DrawLine(Pens.Black, LeftMargin, Y, RightMargin, Y)
      Y += 5
      ' Column headings put customer number and name at the left margin, then invoice number,
      ' date, due date and amount at fixed offsets of 370, 300, 200 and 100 from the right margin.
      ' The name column gets whatever width is left between them, and the row cells below reuse
      ' the same rectangles.
      e.Graphics.DrawString("Kundenr.", PrintFont, Brushes.Black, New RectangleF(LeftMargin, Y, 70, PrintFont.GetHeight(e.Graphics)))
      e.Graphics.DrawString("Navn", PrintFont, Brushes.Black, New RectangleF(LeftMargin + 80, Y, RightMargin - LeftMargin - 80 - 370, PrintFont.GetHeight(e.Graphics)))
      e.Graphics.DrawString("Fakturanr.", PrintFont, Brushes.Black, New RectangleF(RightMargin - 370, Y, 70, PrintFont.GetHeight(e.Graphics)))
      e.Graphics.DrawString("Dato", PrintFont, Brushes.Black, New RectangleF(RightMargin - 300, Y, 100, PrintFont.GetHeight(e.Graphics)))
      e.Graphics.DrawString("Forfall", PrintFont, Brushes.Black, New RectangleF(RightMargin - 200, Y, 100, PrintFont.GetHeight(e.Graphics)))
      e.Graphics.DrawString("Beløp", PrintFont, Brushes.Black, New RectangleF(RightMargin - 100, Y, 100, PrintFont.GetHeight(e.Graphics)), RightFormat)
      Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
      e.Graphics.DrawLine(Pens.Black, LeftMargin, Y, RightMargin, Y)
      Y += 5
      ' Prints rows until the list ends or less than 15 units remain above the bottom margin. Each
      ' printed row adds its Amount to mTotal and advances mCurrentPos, so the next page call
      ' continues with the following invoice.
      While mCurrentPos < mInvoicesToSend.Count AndAlso Y + 15 < BottomMargin
        e.Graphics.DrawString(CStr(mInvoicesToSend(mCurrentPos).Orders(0).Customer.CustomerNo), PrintFont, Brushes.Black, New RectangleF(LeftMargin, Y, 70, PrintFont.Height), RightFormat)
        e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).Customer.Name, PrintFont, Brushes.Black, New RectangleF(LeftMargin + 80, Y, RightMargin - LeftMargin - 80 - 370, PrintFont.Height))
        e.Graphics.DrawString(CStr(mInvoicesToSend(mCurrentPos).Orders(0).InvoiceNo), PrintFont, Brushes.Black, New RectangleF(RightMargin - 370, Y, 70, PrintFont.Height))
        ' InvoiceDate and DueDate are read with .Value, so an order without one of these dates
        ' throws InvalidOperationException and stops the print.
        e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).InvoiceDate.Value.ToShortDateString, PrintFont, Brushes.Black, New RectangleF(RightMargin - 300, Y, 100, PrintFont.Height))
        e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Orders(0).DueDate.Value.ToShortDateString, PrintFont, Brushes.Black, New RectangleF(RightMargin - 200, Y, 100, PrintFont.Height))
        e.Graphics.DrawString(mInvoicesToSend(mCurrentPos).Amount.ToString("n"), PrintFont, Brushes.Black, New RectangleF(RightMargin - 100, Y, 100, PrintFont.Height), RightFormat)
        Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
        mTotal += mInvoicesToSend(mCurrentPos).Amount
        mCurrentPos += 1
      End While
      e.Graphics.DrawLine(Pens.Black, LeftMargin, Y, RightMargin, Y)
      Y += 5
      ' Only the page that prints the last row adds the total line and ends the job. On every
      ' other page, HasMorePages asks the print system for another OnPrintPage call.
      If mCurrentPos >= mInvoicesToSend.Count Then
        e.Graphics.DrawString("Totalt", PrintFont, Brushes.Black, RightMargin - 200, Y)
        e.Graphics.DrawString(mTotal.ToString("n"), PrintFont, Brushes.Black, New RectangleF(RightMargin - 100, Y, 100, PrintFont.GetHeight(e.Graphics)), RightFormat)
        Y = CInt(Y + PrintFont.GetHeight(e.Graphics))
        e.HasMorePages = False
      Else
        e.HasMorePages = True
      End If
      mCurrentPageNo += 1
      ' The page count is not known until the last page, so earlier pages show just their number
      ' and the final page shows both numbers. For example, the third of three pages reads Side 3
      ' av 3.
      If e.HasMorePages Then
        e.Graphics.DrawString("Side " & CStr(mCurrentPageNo), PrintFont, Brushes.Black, New RectangleF(RightMargin - 150, PageTop, 150, PrintFont.Height), RightFormat)
      Else
        e.Graphics.DrawString("Side " & CStr(mCurrentPageNo) & " av " & CStr(mCurrentPageNo), PrintFont, Brushes.Black, New RectangleF(RightMargin - 150, PageTop, 150, PrintFont.Height), RightFormat)
      End If
      MyBase.OnPrintPage(e)
    End Sub
  End Class

  ''' <summary>
  ''' Writes the deposits file for the configured format and delivers it, returning a message for
  ''' the user. An empty string means nothing was sent: the format is None, there are no deposits,
  ''' or no file was produced.
  ''' </summary>
  Public Shared Function GenerateDeposits(Deposits As SmartList(Of Deposit), setup As Setup) As String
    If setup.ReminderFormat > ReminderFormat.None AndAlso Deposits.Count > 0 Then
      ' The output folder is the accounting journal path chosen by ObjectBase.IsNullOrEmpty from
      ' the two setup paths. If the folder is missing and creating it throws, the system temp
      ' folder is used instead, and the returned messages name whichever folder was used.
      Dim Path As String = ObjectBase.IsNullOrEmpty(setup.AccountingJournalPath, setup.DefaultAccountingjournalPath)
      Dim info As New DirectoryInfo(Path)
      If Not info.Exists Then
        Try
          info.Create()
        Catch ex As Exception
          Path = System.IO.Path.GetTempPath
        End Try
      End If
      info = Nothing

      Dim Files As New List(Of String)
      Select Case setup.ReminderFormat
        ' For the Hokas format, HokasDepositsToDisk writes the file and receives
        ' setup.ReminderEmail as its CustomerNo argument, which it writes on every line.
        Case ReminderFormat.Hokas : Files.Add(HokasDepositsToDisk(Path, Deposits, setup.ReminderEmail))
      End Select
      If Files.Count > 0 Then
        Select Case setup.ReminderFormat
          Case ReminderFormat.Hokas
            ' Each file is uploaded under its own bare file name with the reminder username and
            ' password from setup. The first failure returns a message with the folder and the
            ' exception text, and any remaining files are not uploaded.
            Dim webClient As New System.Net.WebClient
            webClient.Credentials = New System.Net.NetworkCredential(setup.ReminderUsername, setup.ReminderPassword)
            Try
              For Each file As String In Files
                webClient.UploadFile("ftp://ftp1.hokas.no/" & IO.Path.GetFileName(file), file)
              Next
            Catch ex As Exception
              Return "Fil med innbetalinger til Høkas er generert, men opplasting til FTP feilet." & vbCrLf &
                     "Send fila manuelt pr e-post..." & vbCrLf &
                     "Den ligger i mappen " & Path & vbCrLf & vbCrLf &
                     "(" & ex.Message & ")"
            End Try
            Return "Fil med innbetalinger til Høkas er sendt på FTP"
          Case ReminderFormat.Ikas
            If setup.ReminderEmail <> "" Then
              Dim Error_MAnn As String = Email.SendEmail(False, setup.LicenceNo, setup.DefaultEmail, setup.Name, setup.ReminderEmail, String.Empty, String.Empty, "Innbetalinger fra kunder", "Her er innbetalingsfila fra " & setup.Name, Files.ToArray)
              If Not String.IsNullOrWhiteSpace(Error_MAnn) Then
                Return "Fil med innbetalinger til Ikas er generert men kunne ikke sendes på e-post." & vbCrLf &
                       Error_MAnn & vbCrLf & vbCrLf &
                       "Send filen manuelt denne gangen." & vbCrLf &
                       "Den ligger i mappen " & Path
              Else
                Return "Fil med innbetalinger til Ikas er sendt pr e-post"
              End If
            Else
              Return "Fil med innbetalinger til Ikas er generert." & vbCrLf & vbCrLf &
                     "Den ligger i mappen " & Path
            End If
          Case Else
            Return String.Empty
        End Select
      Else
        Return String.Empty
      End If
    Else
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Exports the invoices flagged for factoring in the layout chosen in SetupFactoring and sends
  ''' them. It returns Ok with no message when there is nothing to send, Failure with a text naming
  ''' the generated files when delivery cannot happen, and Success after delivery.
  ''' </summary>
  Public Shared Function SendToFactoring(OrdersToSend As SmartList(Of Order), setup As Setup) As FunctionResult
    If OrdersToSend.Count > 0 Then
      'Group(ify) orders on InvoiceNo..
      'Then load setup..
      'and create files accordingly (different companies have different file layouts..)
      Dim Invoices As New Dictionary(Of Integer, Invoice)
      ' Orders without the Factoring flag are skipped, and the rest are merged by InvoiceNo. For
      ' example, two orders both billed on invoice 500 become one Invoice holding two orders.
      For Each Order In OrdersToSend
        If Order.Factoring Then
          If Invoices.ContainsKey(Order.InvoiceNo) Then
            Invoices(Order.InvoiceNo).Orders.Add(Order)
          Else
            Invoices.Add(Order.InvoiceNo, New Invoice(Order))
          End If
        End If
      Next
      If Invoices.Count > 0 Then
        ' The layout, target address or URI, client number and credentials all come from a new
        ' SetupFactoring. The setup argument supplies the folder paths, the sender data and the
        ' PDF header.
        Dim Factoring As New SetupFactoring
        If Factoring.FactoringLayout > FactoringLayoutEnum.None Then
          ' Same folder rule as GenerateDeposits: use the journal path, create it on demand, and
          ' fall back to the temp folder if creating it throws.
          Dim Path As String = ObjectBase.IsNullOrEmpty(setup.AccountingJournalPath, setup.DefaultAccountingjournalPath)
          Dim info As New DirectoryInfo(Path)
          If Not info.Exists Then
            Try
              info.Create()
            Catch ex As Exception
              Path = System.IO.Path.GetTempPath
            End Try
          End If
          info = Nothing
          Dim Files As New List(Of String)
          ' SGFinans yields two files (invoices and customers), and each other listed layout
          ' yields one. A layout value not listed here leaves Files empty, and the send steps
          ' below then run with no files.
          Select Case Factoring.FactoringLayout
            Case FactoringLayoutEnum.SGFinans : Files.AddRange(SGFinansToDisk(Path, Invoices, Factoring))
            Case FactoringLayoutEnum.SveaFinans : Files.Add(SveaFinansToDisk(Path, Invoices, Factoring))
            Case FactoringLayoutEnum.GothiaFinans : Files.Add(GothiaFinansToDisk(Path, Invoices, Factoring))
            Case FactoringLayoutEnum.DnB : Files.Add(DnBToDisk(Path, Invoices, Factoring))
            Case FactoringLayoutEnum.NordeaFinans : Files.Add(NordeaFinansToDisk(Path, Invoices, Factoring))
          End Select
          If Factoring.Email <> String.Empty Then
            If Factoring.Email.Trim.ToLower.StartsWith("ftp://") OrElse Factoring.Email.Trim.ToLower.StartsWith("sftp://") Then
              ' Delivery over ftp or sftp is allowed only when Setup.SharedProVersion is set.
              ' Otherwise a Failure is returned and the files stay on disk for manual sending.
              If Not Setup.SharedProVersion Then
                Return New FunctionResult(Result.Failure, "Fil til factoring er generert men kunne ikke sendes på ftp/sftp." & vbCrLf &
                                                          "Dette krever PRO versjonen av Galderel." & vbCrLf & vbCrLf &
                                                          "Send filene manuelt denne gangen. (" & Join(Files.ToArray, ", ") & ")")
              Else
                Dim uri As Uri
                ' A target that Uri cannot parse ends the send with a Failure naming the files and
                ' the parser message, before any upload starts.
                Try
                  uri = New Uri(Factoring.Email.Trim)
                Catch ex As Exception
                  Return New FunctionResult(Result.Failure, "Fil til factoring er generert men kunne ikke sendes." & vbCrLf &
                                                            "Kjenner ikke igjen formatet på stien." & vbCrLf & vbCrLf &
                                                            "Send filene manuelt denne gangen. (" & Join(Files.ToArray, ", ") & ")" & vbCrLf & vbCrLf &
                                                            "(" & ex.Message & ")")
                End Try
                ' Each file is read whole into a MemoryStream and passed to StoreFile with its
                ' bare file name and the factoring credentials. The first exception returns a
                ' Failure, worded in singular or plural by the file count, and later files are not
                ' sent.
                For Each FileName As String In Files
                  Try
                    Using fs As New FileStream(FileName, FileMode.Open)
                      Using ms As New MemoryStream
                        fs.CopyTo(ms)
                        StoreFile.StoreFile(uri, IO.Path.GetFileName(FileName), Factoring.Username, Factoring.Password, ms)
                      End Using
                    End Using
                  Catch ex As Exception
                    If Files.Count = 1 Then
                      Return New FunctionResult(Result.Failure, "Fil til factoring er generert men kunne ikke sendes på grunn av en feilmelding." & vbCrLf & vbCrLf &
                                                                "Send filene manuelt denne gangen. (" & Join(Files.ToArray, ", ") & ")" & vbCrLf & vbCrLf &
                                                                "(" & ex.Message & ")")
                    Else
                      Return New FunctionResult(Result.Failure, "Filer til factoring er generert men kunne ikke sendes på grunn av en feilmelding." & vbCrLf & vbCrLf &
                                                                "Send filene manuelt denne gangen. (" & Join(Files.ToArray, ", ") & ")" & vbCrLf & vbCrLf &
                                                                "(" & ex.Message & ")")
                    End If
                  End Try
                Next
                ' The success message names the scheme of the parsed URI, for example sftp.
                Return New FunctionResult(Result.Success, "Fil er sendt til factoring pr. " & uri.Scheme)
              End If
            Else
              ' On the e-mail route the attachments are the PDF invoice list, named with the
              ' current minute, followed by every generated data file.
              Dim AttachmentsSpec As New List(Of EmailAttachment)
              Try
                Dim mss As New MemoryStream 'Create stream to hold the pdf
                ' FactoringGetPDF returns Nothing when no page was rendered. In that case only the
                ' data files are attached.
                Dim doc As C1PdfDocument = FactoringGetPDF(Invoices, setup) 'Create PDF from GaldeRelOrdre..
                If doc IsNot Nothing Then
                  doc.Save(mss) 'Save pdf to stream..
                  'This is the specification
                  AttachmentsSpec.Add(Email.MakeAttachment(mss.ToArray, "Factoring_" & Now.ToString("yyyyMMdd-HHmm") & ".PDF", CType(0, AttachmentTypeEnum), 0))
                End If
                'Here we add the factoringfile(s)
                For Each ite As String In Files
                  ' Each attachment is built from its file path. A failure here or while creating
                  ' the PDF returns a Failure before any mail is sent.
                  AttachmentsSpec.Add(Email.MakeAttachment(ite, Nothing, CType(0, AttachmentTypeEnum), 0))
                Next
              Catch ex As Exception
                Return New FunctionResult(Result.Failure, "Fil til factoring er generert men kunne ikke sendes på mail." & vbCrLf &
                                                          "Kunne ikke legge til vedleggene" & vbCrLf & vbCrLf &
                                                          "Send filene manuelt denne gangen. (" & Join(Files.ToArray, ", ") & ")" & vbCrLf & vbCrLf &
                                                          "(" & ex.Message & ")")
              End Try
              ' The subject is the factoring client number followed by the company name. SendEmail
              ' returns an error text, and a blank result counts as success.
              Dim Error_Mann As String = Email.SendEmail(False, setup.LicenceNo, setup.DefaultEmail, setup.Name, Factoring.Email, String.Empty, String.Empty, Factoring.ClientNo & " " & setup.Name, "Vedlagt ligger spesifikasjon og importfil.", AttachmentsSpec.ToArray)
              If String.IsNullOrWhiteSpace(Error_Mann) Then
                Return New FunctionResult(Result.Success, "Fil og fakturaliste er sendt til factoring pr e-post")
              Else
                Return New FunctionResult(Result.Failure, "Fil til factoring er generert men kunne ikke sendes på mail." & vbCrLf &
                                                          Error_Mann & vbCrLf & vbCrLf &
                                                          "Send filene manuelt denne gangen. (" & Join(Files.ToArray, ", ") & ")")
              End If
            End If
          Else
            ' The files exist but no address is configured, so the Failure tells the user to send
            ' them by hand or to add the address and run a copy.
            Return New FunctionResult(Result.Failure, "Fil til factoring er generert (" & Join(Files.ToArray, ", ") & "), men det var ikke satt opp e-post til factoringselskapet." & vbCrLf &
                                                      "Filen er ikke sendt. Send denne manuelt nå, eller legg inn e-post adresse og kjør en kopi")
          End If
        Else
          ' Factoring invoices exist but the layout is None, so no file is written and the user is
          ' asked to fix the setup.
          Return New FunctionResult(Result.Failure, "Det er fakturaer som er skrevet ut med factoring, men Factoringoppsettet er satt til (ingen)" & vbCrLf &
                                                    "Korriger factoringoppsett og kjør en kopi")
        End If
      Else
        Return New FunctionResult(Result.Ok, String.Empty)
      End If
    Else
      Return New FunctionResult(Result.Ok, String.Empty)
    End If
  End Function

  ''' <summary>
  ''' Exports all given orders, merged by invoice number without any Factoring filter, in the format
  ''' from Setup.ReminderFormat, then delivers the file. Format None returns Ok with no message, and
  ''' an empty order list returns Success with an informational message.
  ''' </summary>
  Public Shared Function GenerateReminders(OrdersToSend As SmartList(Of Order), Setup As Setup) As FunctionResult
    If Setup.ReminderFormat > ReminderFormat.None Then
      If OrdersToSend.Count > 0 Then
        Dim Invoices As New Dictionary(Of Integer, Invoice)
        For Each Order In OrdersToSend
          If Invoices.ContainsKey(Order.InvoiceNo) Then
            Invoices(Order.InvoiceNo).Orders.Add(Order)
          Else
            Invoices.Add(Order.InvoiceNo, New Invoice(Order))
          End If
        Next
        ' Same output folder rule as the other entry points, with the temp folder as fallback.
        Dim Path As String = ObjectBase.IsNullOrEmpty(Setup.AccountingJournalPath, Setup.DefaultAccountingjournalPath)
        Dim info As New DirectoryInfo(Path)
        If Not info.Exists Then
          Try
            info.Create()
          Catch ex As Exception
            Path = System.IO.Path.GetTempPath
          End Try
        End If
        info = Nothing

        Dim Files As New List(Of String)
        Select Case Setup.ReminderFormat
          ' Each format writes exactly one file. HokasToDisk receives Setup.ReminderEmail as the
          ' customer number it writes on every line.
          Case ReminderFormat.Hokas : Files.Add(HokasToDisk(Path, Invoices, Setup.ReminderEmail))
          Case ReminderFormat.Ikas : Files.Add(IkasToDisk(Path, Invoices))
          Case ReminderFormat.IFS : Files.Add(IFSToDisk(Path, Invoices))
          Case ReminderFormat.Predator : Files.Add(PredatorToDisk(Path, Invoices))
        End Select
        Select Case Setup.ReminderFormat
          ' Hokas files are uploaded by FTP with Setup.ReminderUsername. An upload error returns
          ' Failure with the folder, so the file can be mailed by hand.
          Case ReminderFormat.Hokas
            ' ftp1.hokas.no Port 21
            ' Username: "kundenummer"
            Dim webClient As New System.Net.WebClient
            webClient.Credentials = New System.Net.NetworkCredential(Setup.ReminderUsername, "<HOKAS_FTP_PASSWORD>")
            Try
              For Each file As String In Files
                webClient.UploadFile("ftp://ftp1.hokas.no/" & IO.Path.GetFileName(file), file)
              Next
            Catch ex As Exception
              Return New FunctionResult(Result.Failure, "Fila til Høkas er generert, men opplasting til FTP feilet." & vbCrLf &
                                                        "Send fila manuelt pr e-post..." & vbCrLf &
                                                        "Den ligger i mappen " & Path)
            End Try
            Return New FunctionResult(Result.Success, "Fil til Høkas er sendt på FTP")
          ' Ikas, IFS and Predator follow one pattern. With a ReminderEmail set, the file is
          ' mailed under the subject Fakturainformasjon, and SendEmail's error text decides
          ' between Success and Failure. Without one, the file is only written and Success is
          ' returned.
          Case ReminderFormat.Ikas
            If Setup.ReminderEmail <> "" Then
              Dim Error_Mann As String = Email.SendEmail(False, Setup.LicenceNo, Setup.DefaultEmail, Setup.Name, Setup.ReminderEmail, String.Empty, String.Empty, "Fakturainformasjon", "Her er faktura fila fra " & Setup.Name, Files.ToArray)
              If String.IsNullOrWhiteSpace(Error_Mann) Then
                Return New FunctionResult(Result.Success, "Fil til Ikas er sendt pr e-post")
              Else
                Return New FunctionResult(Result.Failure, "Fil til Ikas er generert men kunne ikke sendes på mail." & vbCrLf &
                                                          Error_Mann & vbCrLf & vbCrLf &
                                                          "Send filen manuelt denne gangen." & vbCrLf &
                                                          "Den ligger i mappen " & Path)
              End If
            Else
              Return New FunctionResult(Result.Success, "Fil til Ikas er generert")
            End If
          Case ReminderFormat.IFS
            If Setup.ReminderEmail <> "" Then
              Dim Error_Mann As String = Email.SendEmail(False, Setup.LicenceNo, Setup.DefaultEmail, Setup.Name, Setup.ReminderEmail, String.Empty, String.Empty, "Fakturainformasjon", "Her er faktura fila fra " & Setup.Name, Files.ToArray)
              If String.IsNullOrWhiteSpace(Error_Mann) Then
                Return New FunctionResult(Result.Success, "Fil til IFS er sendt pr e-post")
              Else
                Return New FunctionResult(Result.Failure, "Fil til IFS er generert men kunne ikke sendes på mail." & vbCrLf &
                                                          Error_Mann & vbCrLf & vbCrLf &
                                                          "Send filen manuelt denne gangen." & vbCrLf &
                                                          "Den ligger i mappen " & Path)
              End If
            Else
              Return New FunctionResult(Result.Success, "Fil til Ifs er generert")
            End If
          ' The Predator messages refer to the receiver only as credit administration
          ' (kreditadministrasjon).
          Case ReminderFormat.Predator
            If Setup.ReminderEmail <> "" Then
              Dim Error_Mann As String = Email.SendEmail(False, Setup.LicenceNo, Setup.DefaultEmail, Setup.Name, Setup.ReminderEmail, String.Empty, String.Empty, "Fakturainformasjon", "Her er faktura fila fra " & Setup.Name, Files.ToArray)
              If String.IsNullOrWhiteSpace(Error_Mann) Then
                Return New FunctionResult(Result.Success, "Fil til kreditadministrasjon er sendt pr e-post")
              Else
                Return New FunctionResult(Result.Failure, "Fil til kreditadministrasjon er generert men kunne ikke sendes på mail." & vbCrLf &
                                                          Error_Mann & vbCrLf & vbCrLf &
                                                          "Send filen manuelt denne gangen." & vbCrLf &
                                                          "Den ligger i mappen " & Path)
              End If
            Else
              Return New FunctionResult(Result.Success, "Fil til kreditadministrasjon er generert")
            End If
        End Select
      Else
        Return New FunctionResult(Result.Success, "Ingen fakturaer å sende til kreditadministrasjon")
      End If
    End If
    ' Reached when ReminderFormat is None, or when it holds a value that none of the cases above
    ' handles.
    Return New FunctionResult(Result.Ok, String.Empty)
  End Function

    ''' <summary>
    ''' Renders a FactoringPrintDocument through a PreviewPrintController, which keeps each page as
    ''' an image instead of printing it. The images are copied into a C1PdfDocument with the same
    ''' paper kind and orientation, and Nothing is returned when no page was produced.
    ''' </summary>
    Private Shared Function FactoringGetPDF(InvoicesToSend As Dictionary(Of Integer, Invoice), setup As Setup) As C1PdfDocument
    Dim Controller As New PreviewPrintController
        Dim document As New FactoringPrintDocument(New List(Of Invoice)(InvoicesToSend.Values), setup)
    document.PrintController = Controller
    ' The setup printer is used for page metrics when one is named. An invalid printer name is
    ' cleared, which makes PrinterSettings fall back to the default printer.
    If Not String.IsNullOrEmpty(setup.Printer) Then
      document.PrinterSettings.PrinterName = setup.Printer
    End If
        If Not document.PrinterSettings.IsValid Then
            document.PrinterSettings.PrinterName = Nothing
        End If
        ' Print runs OnBeginPrint and every OnPrintPage synchronously, so the preview pages exist
        ' by the time GetPreviewPageInfo is read.
        document.Print()
    Dim pages() As System.Drawing.Printing.PreviewPageInfo
    pages = Controller.GetPreviewPageInfo
    If pages.Length > 0 Then
            ' The paper kind is read from DefaultPageSettings after OnBeginPrint has run, so it is
            ' A4 in portrait. Fonts are embedded in the PDF.
            Dim pdf As New C1PdfDocument(document.DefaultPageSettings.PaperSize.Kind, document.DefaultPageSettings.Landscape)
            pdf.FontType = FontTypeEnum.Embedded
      ' A new PDF already has a first page, so page 0 is drawn on it and NewPage is called only
      ' for the following images. Each image is stretched over the whole page rectangle.
      pdf.DrawImage(pages(0).Image, pdf.PageRectangle)
      For intPage As Integer = 1 To pages.Length - 1
                pdf.NewPage()
                pdf.DrawImage(pages(intPage).Image, pdf.PageRectangle)
            Next
            Return pdf
        Else
            Return Nothing
        End If
    End Function

  ''' <summary>
  ''' Builds a DnB.BatchCollection with one batch holding one DnB.Invoice per grouped invoice, then
  ''' serialises it with XmlSerializer to Factoring_yyyyMMdd-HHmm.xml in Path. The writer is opened
  ''' without append, so a second run in the same minute replaces the file.
  ''' </summary>
  Private Shared Function DnBToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice), SetupFactoring As SetupFactoring) As String
    Dim XMLPath As String = IO.Path.Combine(Path, "Factoring_" & Now.ToString("yyyyMMdd-HHmm") & ".xml")
    ' Batch header: the version and definer are fixed strings, the client id comes from
    ' SetupFactoring, the company name is cut to 35 characters, the batch number is 1 and the
    ' running application version is cut to 10 characters.
    Dim dnbc As New DnB.BatchCollection With {
      .Version = "3.0",
      .DefinedBy = "DNB Finans",
      .TransferDateTime = Now,
      .Batch = {New DnB.Batch With {
        .ClientId = SetupFactoring.ClientNo,
        .ClientName = Left(Setup.SharedName, 35),
        .BatchDate = Now,
        .BatchNbr = 1,
        .InvSys = "Galderel",
        .InvSysVer = Left(My.Application.Info.Version.ToString, 10)}}}
    Dim di As New List(Of DnB.Invoice)
    For Each Invoice In InvoicesToSend
      Dim i As New DnB.Invoice
      ' A negative total marks a credit note; zero counts as an ordinary invoice.
      If Invoice.Value.Amount < 0D Then
        i.InvType = DnB.InvoiceInvType.CreditNote
      Else
        i.InvType = DnB.InvoiceInvType.Invoice
      End If
      ' The currency falls back to NOK unless the first order holds a three-letter code.
      If String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).CurrencyISO) OrElse Invoice.Value.Orders(0).CurrencyISO.Length <> 3 Then
        i.InvCcy = "NOK"
      Else
        i.InvCcy = Invoice.Value.Orders(0).CurrencyISO
      End If
      ' Debtor data comes from the first order's customer. Left cuts each text to its field
      ' length, for example names to 35 characters.
      i.Debtor = New DnB.Debtor With {
        .DebtorName = Left(Invoice.Value.Orders(0).GetCustomer.Name, 35),
        .ItemElementName = DnB.ItemChoiceType.ClientDebtorNbr,
        .Item = Invoice.Value.Orders(0).GetCustomer.CustomerNo
      }
      ' The VAT number is the string returned by UBL.GetOnlyDigits. An empty result, or one longer
      ' than 17 characters, is written as N/A.
      Dim CleanedNumber As String = UBL.GetOnlyDigits(Invoice.Value.Orders(0).GetCustomer.CompanyNo)
      If String.IsNullOrWhiteSpace(CleanedNumber) OrElse CleanedNumber.Length > 17 Then
        i.Debtor.DebtorVATNbr = "N/A"
      Else
        i.Debtor.DebtorVATNbr = CleanedNumber
      End If
      ' The postal address prefers MailingAddress and falls back to MailingAddress2, and stays
      ' unset when both are blank. The same preference order applies below to Telephone then
      ' Phone, and to InvoiceEmail then Email.
      If Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.MailingAddress) Then
        i.Debtor.DebtorPostalAddr = Left(Invoice.Value.Orders(0).GetCustomer.MailingAddress, 35)
      ElseIf Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.MailingAddress2) Then
        i.Debtor.DebtorPostalAddr = Left(Invoice.Value.Orders(0).GetCustomer.MailingAddress2, 35)
      End If
      If Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.VisitingAddress) Then
        i.Debtor.DebtorSuplAddr = Left(Invoice.Value.Orders(0).GetCustomer.VisitingAddress, 35)
      End If
      i.Debtor.DebtorPostalCode = Left(Invoice.Value.Orders(0).GetCustomer.MailingZip, 9)
      i.Debtor.DebtorCity = Left(Invoice.Value.Orders(0).GetCustomer.MailingCity, 25)
      ' The country code defaults to NO unless MailingCountry.Alpha2 is exactly two characters.
      If String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.MailingCountry.Alpha2) OrElse Invoice.Value.Orders(0).GetCustomer.MailingCountry.Alpha2.Length <> 2 Then
        i.Debtor.DebtorCtryCode = "NO"
      Else
        i.Debtor.DebtorCtryCode = Invoice.Value.Orders(0).GetCustomer.MailingCountry.Alpha2
      End If
      If Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.Telephone) Then
        i.Debtor.DebtorPhone = Left(Invoice.Value.Orders(0).GetCustomer.Telephone, 15)
      ElseIf Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.Phone) Then
        i.Debtor.DebtorPhone = Left(Invoice.Value.Orders(0).GetCustomer.Phone, 15)
      End If
      If Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.Telefax) Then
        i.Debtor.DebtorFax = Left(Invoice.Value.Orders(0).GetCustomer.Telefax, 15)
      End If
      If Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.InvoiceEmail) Then
        i.Debtor.DebtorEmail = Left(Invoice.Value.Orders(0).GetCustomer.InvoiceEmail, 100)
      ElseIf Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.Email) Then
        i.Debtor.DebtorEmail = Left(Invoice.Value.Orders(0).GetCustomer.Email, 100)
      End If
      ' The invoice header uses the dictionary key as the invoice number, and takes the dates, the
      ' payment term name and, if present, the KID from the first order.
      i.InvoiceHeader = New DnB.InvoiceHeader With {
        .InvNbr = Invoice.Key,
        .InvDate = Invoice.Value.Orders(0).InvoiceDate,
        .DueDate = Invoice.Value.Orders(0).DueDate,
        .PmtTerms = New DnB.InvoiceHeaderPmtTerms With {
          .PmtTermsText = Left(Invoice.Value.Orders(0).PaymentTerm.Name, 35)
         }
      }
      If Not String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).KidCode) Then
        i.InvoiceHeader.Kid = Invoice.Value.Orders(0).KidCode
      End If
      ' One OrderDetails is built per grouped order, each carrying its own item lines, so a
      ' multi-order invoice keeps its order structure.
      Dim Orders As New List(Of DnB.OrderDetails)
      For Each Order In Invoice.Value.Orders
        Dim od As New DnB.OrderDetails With {
        .OrderNbr = Order.ID,
        .OrderDate = Order.OrderDate
        }
        If Not String.IsNullOrWhiteSpace(Order.Reference) Then
          od.OrderRefTxt = Left(Order.Reference, 35)
        End If
        Dim ilc As New List(Of DnB.ItemLine)
        For Each ol In Order.OrderLines
          ' Quantities, prices, amounts and VAT rates are rounded to 2 decimals with midpoints
          ' away from zero, so 2.345 becomes 2.35 and -2.345 becomes -2.35.
          Dim il As New DnB.ItemLine With {
            .ItemId = Left(ol.ArticleNo, 15),
            .ItemDescr = Left(ol.Description, 140),
            .NbrOfUnits = Decimal.Round(ol.Count, 2, MidpointRounding.AwayFromZero)
          }
          If ol.Article.Unit.ID > 0 Then
            il.Unit = Left(ol.Article.Unit.Name, 15)
          End If
          il.UnitPrice = Decimal.Round(ol.NetPrice, 2, MidpointRounding.AwayFromZero)
          ' A discount percentage is written only when it is non-zero, as invariant-culture text
          ' with a point, for example 12.5.
          If Not ol.Discount = Decimal.Zero Then
            il.ItemElementName = DnB.ItemChoiceType1.DiscPercent
            il.Item = Decimal.Round(ol.Discount, 2, MidpointRounding.AwayFromZero).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
          End If
          il.Amt = Decimal.Round(ol.NetAmount, 2, MidpointRounding.AwayFromZero)
          il.VATPct = Decimal.Round(ol.VatPercentage, 2, MidpointRounding.AwayFromZero)
          If Not String.IsNullOrWhiteSpace(ol.Info) Then il.Txt = Left(ol.Info, 140)
          ' The EAN is sent only when the article's first EAN number passes the GTIN-13 check.
          If Ean.IsGTIN13(ol.Article.FirstEanNo) Then il.Ean = ol.Article.FirstEanNo
          ilc.Add(il)
        Next
        od.Item = ilc.ToArray
        Orders.Add(od)
      Next
      i.Items = Orders.ToArray
      ' The totals round the Invoice sums themselves rather than adding up the rounded line
      ' amounts.
      i.Total = New DnB.InvoiceTotal With {
        .NetAmt = Decimal.Round(Invoice.Value.NetAmount, 2, MidpointRounding.AwayFromZero),
        .VATAmt = Decimal.Round(Invoice.Value.VatAmount, 2, MidpointRounding.AwayFromZero),
        .TotalAmt = Decimal.Round(Invoice.Value.Amount, 2, MidpointRounding.AwayFromZero)
      }
      ' AssignClause carries SetupFactoring.InvoiceText, up to 800 characters.
      i.AssignClause = Left(SetupFactoring.InvoiceText, 800)
      di.Add(i)
    Next
    dnbc.Batch(0).Invoice = di.ToArray
    Dim xSer2 As New XmlSerializer(GetType(DnB.BatchCollection))
    ' The writer is closed before the path is returned, so the caller can read or attach the
    ' finished file.
    Dim OutFile2 As New StreamWriter(XMLPath, False)
    xSer2.Serialize(OutFile2, dnbc)
    OutFile2.Close()
    OutFile2.Dispose()
    OutFile2 = Nothing
    Return XMLPath
  End Function

  ''' <summary>
  ''' Writes two UTF-16 XML files with the same minute stamp. Factoring_*.xml holds one Faktura per
  ''' invoice, and Kunde_*.xml holds one Kunde per distinct customer number. Both writers are filled
  ''' in the same loop and closed at the end, and the invoice file path is returned first.
  ''' </summary>
  Private Shared Function SGFinansToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice), SetupFactoring As SetupFactoring) As List(Of String)
    Dim XMLPath As String = IO.Path.Combine(Path, "Factoring_" & Now.ToString("yyyyMMdd-HHmm") & ".xml")
    Dim specification As New Xml.XmlTextWriter(XMLPath, System.Text.Encoding.Unicode)
    Dim XMLCustomerPath As String = IO.Path.Combine(Path, "Kunde_" & Now.ToString("yyyyMMdd-HHmm") & ".xml")
    Dim custfile As New Xml.XmlTextWriter(XMLCustomerPath, System.Text.Encoding.Unicode)
    specification.WriteStartDocument()
    specification.WriteStartElement("Fakturaer", "urn:sgfinans-factoring-no:faktura_schema")
    custfile.WriteStartDocument()
    custfile.WriteStartElement("Kunder", "urn:sgfinans-factoring-no:kunde_schema")
    ' Customer numbers already written, so a customer with several invoices appears only once in
    ' the customer file.
    Dim HasUsed As New List(Of Integer)
    For Each Invoice In InvoicesToSend
      If Not HasUsed.Contains(Invoice.Value.Orders(0).GetCustomer.CustomerNo) Then
        HasUsed.Add(Invoice.Value.Orders(0).GetCustomer.CustomerNo)
        custfile.WriteStartElement("Kunde")
        custfile.WriteElementString("Klientnr", SetupFactoring.ClientNo)
        custfile.WriteElementString("Kundenr", Invoice.Value.Orders(0).GetCustomer.CustomerNo)
        custfile.WriteStartElement("OrgPersonnr")
        custfile.WriteElementString("Organisasjonsnr", Invoice.Value.Orders(0).GetCustomer.CompanyNo)
        custfile.WriteEndElement() '/OrgPersonnr
        custfile.WriteStartElement("Navn")
        custfile.WriteElementString("EtternavnFirmanavn", Invoice.Value.Orders(0).GetCustomer.Name)
        custfile.WriteEndElement() '/Navn
        custfile.WriteStartElement("Adresse")
        ' Postadresse uses MailingAddress2 when MailingAddress is blank after trimming.
        If Invoice.Value.Orders(0).GetCustomer.MailingAddress.Trim = "" Then custfile.WriteElementString("Postadresse", Invoice.Value.Orders(0).GetCustomer.MailingAddress2) Else custfile.WriteElementString("Postadresse", Invoice.Value.Orders(0).GetCustomer.MailingAddress)
        custfile.WriteElementString("Postnr", Invoice.Value.Orders(0).GetCustomer.MailingZip)
        custfile.WriteElementString("Poststed", Invoice.Value.Orders(0).GetCustomer.MailingCity)
        ' A country with ID 0 is written as Norge with the codes NO and 578.
        If Invoice.Value.Orders(0).GetCustomer.MailingCountry.ID > 0 Then
          custfile.WriteElementString("Landnavn", Invoice.Value.Orders(0).GetCustomer.MailingCountry.Name)
          custfile.WriteElementString("LandkodeAlfa", Invoice.Value.Orders(0).GetCustomer.MailingCountry.Alpha2)
          custfile.WriteElementString("LandkodeNumerisk", Invoice.Value.Orders(0).GetCustomer.MailingCountry.Numeric)
        Else
          custfile.WriteElementString("Landnavn", "Norge")
          custfile.WriteElementString("LandkodeAlfa", "NO")
          custfile.WriteElementString("LandkodeNumerisk", 578)
        End If
        custfile.WriteEndElement() '/Adresse
        custfile.WriteElementString("Kontaktperson", Invoice.Value.Orders(0).GetCustomer.Contact)
        custfile.WriteElementString("Telefonnr", Invoice.Value.Orders(0).GetCustomer.Telephone)
        If Invoice.Value.Orders(0).GetCustomer.Currency.ID > 0 Then
          custfile.WriteElementString("Valutakode", Invoice.Value.Orders(0).GetCustomer.Currency.ISO)
        Else
          custfile.WriteElementString("Valutakode", "NOK")
        End If
        custfile.WriteEndElement() '/Kunde
      End If

      specification.WriteStartElement("Faktura")
      ' Transaction code 9 is written for a negative net amount, and 1 otherwise.
      If Invoice.Value.NetAmount < 0 Then
        specification.WriteElementString("Transaksjonskode", 9)
      Else
        specification.WriteElementString("Transaksjonskode", 1)
      End If
      specification.WriteElementString("Klientnr", SetupFactoring.ClientNo)
      specification.WriteElementString("Kundenr", Invoice.Value.Orders(0).GetCustomer.CustomerNo)
      specification.WriteElementString("Fakturanr", Invoice.Key)
      ' Both dates are six digits, two each for year, month and day.
      specification.WriteElementString("Fakturadato", Invoice.Value.Orders(0).InvoiceDate.Value.ToString("yyMMdd"))
      specification.WriteElementString("Forfallsdato", Invoice.Value.Orders(0).DueDate.Value.ToString("yyMMdd"))
      ' The amount is net plus VAT, rounded to 2 decimals, times 100 and without a sign, because
      ' the sign is carried by the transaction code. A credit of -1250.00 is written as 125000
      ' with code 9.
      specification.WriteElementString("Belop", Math.Abs(Decimal.Round(Invoice.Value.NetAmount + Invoice.Value.VatAmount, 2) * 100).ToString("0"))
      specification.WriteEndElement() 'Faktura
    Next
    custfile.WriteEndElement() '/Kunder
    specification.WriteEndElement() '/Fakturaer
    custfile.WriteEndDocument()
    specification.WriteEndDocument()
    custfile.Close()
    specification.Close()
    Return New List(Of String)(New String() {XMLPath, XMLCustomerPath})
  End Function

  ''' <summary>
  ''' Writes a fixed-width file: one 00 header record, one 01 record per invoice and a 99 trailer
  ''' with the count and total. Every text field is padded and then cut to its exact width with
  ''' PadLeft or PadRight plus Substring, so the record positions never shift.
  ''' </summary>
  Private Shared Function SveaFinansToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice), SetupFactoring As SetupFactoring) As String
    ' The keys are copied to an array only to reach the first invoice, whose accounting journal
    ' number names the file.
    Dim InvoiceNos(InvoicesToSend.Count - 1) As Integer
    InvoicesToSend.Keys.CopyTo(InvoiceNos, 0)

    ' The file name is f, then MMdd, then the last two digits of that journal number zero-padded
    ' (7 becomes 07, 123 becomes 23), with ClientNo as the extension.
    Dim FilNavn As String = IO.Path.Combine(Path, "f" & Now.ToString("MMdd") & Right(InvoicesToSend(InvoiceNos(0)).Orders(0).AccountingJournalNo.ToString.PadLeft(2, "0"c), 2) & "." & SetupFactoring.ClientNo)
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding("iso-8859-1"))
    ' ClientNo is left-padded with zeros to 7 characters and cut to 7, so 1234 becomes 0001234.
    FileWriter.WriteLine("00" & SetupFactoring.ClientNo.PadLeft(7, "0"c).Substring(0, 7) & Now.ToString("yyyyMMdd"))
    Dim Total As Decimal = 0D
    For Each Invoice In InvoicesToSend
      Total += Invoice.Value.Amount
      Dim TextOne As New System.Text.StringBuilder
      TextOne.Append("01")
      TextOne.Append(SetupFactoring.ClientNo.PadLeft(7, "0"c).Substring(0, 7))
      ' The invoice and customer numbers become 10-digit zero-padded fields.
      TextOne.Append(Invoice.Key.ToString("0000000000").Substring(0, 10))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.CustomerNo.ToString("0000000000").Substring(0, 10))
      TextOne.Append("00000")
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.Name.PadRight(40).Substring(0, 40))
      If Invoice.Value.Orders(0).GetCustomer.ContactOnInvoice Then
        TextOne.Append(Invoice.Value.Orders(0).GetCustomer.Contact.PadRight(40).Substring(0, 40))
      Else
        TextOne.Append(Space(40))
      End If
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingAddress.PadRight(40).Substring(0, 40))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingZip.PadLeft(5, "0"c).Substring(0, 5))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingCity.PadRight(20).Substring(0, 20))
      ' The organisation number is lowered and stripped of spaces, mva and no before padding, so
      ' NO 987654321 MVA becomes 0987654321.
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.CompanyNo.ToLower.Replace(" ", "").Replace("mva", "").Replace("no", "").PadLeft(10, "0"c).Substring(0, 10))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.Telephone.PadRight(18).Substring(0, 18))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingCountry.Alpha2.PadRight(3).Substring(0, 3))
      ' A missing invoice date uses the current time, and a missing due date uses the invoice
      ' date.
      TextOne.Append(Invoice.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMdd"))
      TextOne.Append(Invoice.Value.Orders(0).DueDate.GetValueOrDefault(Invoice.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now)).ToString("yyyyMMdd"))
      TextOne.Append(Invoice.Value.Orders(0).Employee.Name.PadRight(32).Substring(0, 32))
      TextOne.Append(Invoice.Value.Orders(0).YourRef.PadRight(32).Substring(0, 32))
      TextOne.Append(Space(32))
      ' Amounts are in hundredths with a trailing sign: 1250.00 becomes 00000125000+ and -1250.00
      ' becomes 00000125000-. The currency code and rate times 100 are added only when
      ' ExchangeRate is non-zero; otherwise those 11 positions are left blank.
      If Not Invoice.Value.Orders(0).ExchangeRate = Decimal.Zero Then
        TextOne.Append((Invoice.Value.Amount * 100).ToString("00000000000+;00000000000-"))
        TextOne.Append((Invoice.Value.VatAmount * 100).ToString("00000000000+;00000000000-"))
        TextOne.Append(Invoice.Value.Orders(0).CurrencyISO.PadRight(3).Substring(0, 3))
        TextOne.Append((Invoice.Value.Orders(0).ExchangeRate * 100).ToString("00000000"))
      Else
        TextOne.Append((Invoice.Value.Amount * 100).ToString("00000000000+;00000000000-"))
        TextOne.Append((Invoice.Value.VatAmount * 100).ToString("00000000000+;00000000000-"))
        TextOne.Append(Space(3))
        TextOne.Append(Space(8))
      End If
      TextOne.Append(Space(36))
      TextOne.Append(Space(3))
      TextOne.Append(Space(1))
      TextOne.Append(Space(3))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.Email.PadRight(50).Substring(0, 50))
      TextOne.Append(Space(2))
      TextOne.Append(Space(11)) ' Lenke til faktura på nett
      TextOne.Append(Space(2))
      TextOne.Append(Invoice.Value.Orders(0).KidCode.PadLeft(25, "0"c).Substring(0, 25))
      ' K marks a negative amount (a credit), and D marks anything else.
      If Invoice.Value.Amount < 0 Then
        TextOne.Append("K")
      Else
        TextOne.Append("D")
      End If
      TextOne.Append(Space(1))
      TextOne.Append(Space(1))
      TextOne.Append(Space(25))
      TextOne.Append(Space(8))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.Name.PadRight(40).Substring(0, 40))
      If Invoice.Value.Orders(0).GetCustomer.ContactOnInvoice Then
        TextOne.Append(Invoice.Value.Orders(0).GetCustomer.Contact.PadRight(40).Substring(0, 40))
      Else
        TextOne.Append(Space(40))
      End If
      ' With no second address line, the 40-character slot before MailingAddress is left blank.
      ' Otherwise the two lines fill both slots in order.
      If String.IsNullOrWhiteSpace(Invoice.Value.Orders(0).GetCustomer.MailingAddress2) Then
        TextOne.Append(Space(40))
        TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingAddress.PadRight(40).Substring(0, 40))
      Else
        TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingAddress.PadRight(40).Substring(0, 40))
        TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingAddress2.PadRight(40).Substring(0, 40))
      End If
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingZip.PadRight(5).Substring(0, 5))
      TextOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingCity.PadRight(20).Substring(0, 20))
      FileWriter.WriteLine(TextOne)
    Next
    ' The trailer repeats the client number and date, then gives the invoice count in 9 digits and
    ' the total of Amount in hundredths as 12 digits plus a sign.
    FileWriter.WriteLine("99" & SetupFactoring.ClientNo.PadLeft(7, "0"c).Substring(0, 7) & Now.ToString("yyyyMMdd") & InvoicesToSend.Count.ToString.PadLeft(9, "0"c).Substring(0, 9) & (Total * 100).ToString("000000000000+;000000000000-"))
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Maps an ISO currency code, ignoring case, to the numeric code used by NordeaFinansToDisk.
  ''' Codes not listed, including NOK, give 1.
  ''' </summary>
  Private Shared Function GetNordeaFinansCurrencyCode(iso As String) As Integer
    Select Case iso.ToLower
      Case "cad" : Return 9
      Case "usd" : Return 15
      Case "chf" : Return 34
      Case "dkk" : Return 42
      Case "sek" : Return 44
      Case "isk" : Return 46
      Case "gbp" : Return 72
      Case "sgd" : Return 88
      Case "jpy" : Return 90
      Case "aud" : Return 91
      Case "eur" : Return 93
      Case "pln" : Return 94
      Case Else : Return 1
    End Select
  End Function

  ''' <summary>
  ''' Writes one batch per currency code and sign: invoices with a positive or zero amount first,
  ''' then credit notes. Each batch is a type 1 header carrying the batch sum in hundredths,
  ''' followed by one type 2 line per invoice.
  ''' </summary>
  Private Shared Function NordeaFinansToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice), SetupFactoring As SetupFactoring) As String
    ' The first invoice's accounting journal number goes unpadded into the file name.
    Dim AccountingJournalNo As String = InvoicesToSend.First.Value.Orders(0).AccountingJournalNo
    Dim Invoices As New Dictionary(Of Integer, List(Of Invoice))
    Dim CreditNotes As New Dictionary(Of Integer, List(Of Invoice))
    For Each Invoice In InvoicesToSend
      ' Invoices with an Amount below zero go into CreditNotes and the rest into Invoices, each
      ' dictionary keyed by currency code.
      If Invoice.Value.Amount < 0 Then
        Dim Index As Integer = GetNordeaFinansCurrencyCode(Invoice.Value.Orders(0).CurrencyISO)
        Dim list As List(Of Invoice) = Nothing
        If CreditNotes.TryGetValue(Index, list) Then
          list.Add(Invoice.Value)
        Else
          CreditNotes.Add(Index, New List(Of Invoice) From {Invoice.Value})
        End If
      Else
        Dim Index As Integer = GetNordeaFinansCurrencyCode(Invoice.Value.Orders(0).CurrencyISO)
        Dim list As List(Of Invoice) = Nothing
        If Invoices.TryGetValue(Index, list) Then
          list.Add(Invoice.Value)
        Else
          Invoices.Add(Index, New List(Of Invoice) From {Invoice.Value})
        End If
      End If
    Next
    'Print
    Dim FilNavn As String = IO.Path.Combine(Path, "f" & Now.ToString("MMdd") & AccountingJournalNo & "." & SetupFactoring.ClientNo)
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding("iso-8859-1"))
    ' The batch sequence number starts at the lowest invoice number in the run and rises by one
    ' per batch, across both invoice and credit batches. For example, invoices 105 and 110 in NOK
    ' plus one EUR credit note give batches 105 and 106.
    Dim LøpeNo As Integer = InvoicesToSend.Min(Function(item As KeyValuePair(Of Integer, Invoice)) item.Key)
    'Fakturaer
    If Invoices.Count > 0 Then
      For Each Pair In Invoices
        'Totals
        If Pair.Key = 1 Then
          ' In this header the digit 1 after the sequence number marks an invoice batch, and the
          ' batch sum is Amount times 100 in 13 digits.
          FileWriter.WriteLine("1" & LøpeNo.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "530D0101" & LøpeNo.ToString.PadLeft(6, "0"c).Substring(0, 6) & "1" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item As Invoice) item.Amount) * 100).ToString("0000000000000") & Space(36))
        Else
          FileWriter.WriteLine("1" & LøpeNo.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "527E" & Pair.Key.ToString("00") & Pair.Key.ToString("00") & LøpeNo.ToString.PadLeft(6, "0"c).Substring(0, 6) & "1" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item As Invoice) item.Amount) * 100).ToString("0000000000000") & Space(36))
        End If
        'Lines
        For Each item In Pair.Value
          ' Each line holds the customer and invoice numbers as 7 digits, both dates as ddMMyy (a
          ' missing date becomes today) and the amount in 11 digits. Substring keeps the leading
          ' digits of any longer number.
          FileWriter.WriteLine("2" & LøpeNo.ToString.PadLeft(5, "0"c).Substring(0, 5) & item.Orders(0).GetCustomer.CustomerNo.ToString("0000000").Substring(0, 7) & item.Orders(0).InvoiceNo.ToString("0000000").Substring(0, 7) & item.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("ddMMyy") & item.Orders(0).DueDate.GetValueOrDefault(Now).ToString("ddMMyy") & (item.Amount * 100).ToString("00000000000").Substring(0, 11) & Space(37))
        Next
        LøpeNo += 1
      Next
    End If
    'Kreditfaktura
    If CreditNotes.Count > 0 Then
      For Each Pair In CreditNotes
        If Pair.Key = 1 Then
          ' Credit batches use the digit 2 and multiply by -100, so the negative amounts are
          ' written as positive digits.
          FileWriter.WriteLine("1" & LøpeNo.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "530D0101" & LøpeNo.ToString.PadLeft(6, "0"c).Substring(0, 6) & "2" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item As Invoice) item.Amount) * -100).ToString("0000000000000") & Space(36))
        Else
          FileWriter.WriteLine("1" & LøpeNo.ToString.PadLeft(5, "0"c).Substring(0, 5) & SetupFactoring.ClientNo.PadLeft(4, "0"c).Substring(0, 4) & "527E" & Pair.Key.ToString("00") & Pair.Key.ToString("00") & LøpeNo.ToString.PadLeft(6, "0"c).Substring(0, 6) & "2" & Now.ToString("ddMMyy") & (Pair.Value.Sum(Function(item As Invoice) item.Amount) * -100).ToString("0000000000000") & Space(36))
        End If
        'Lines
        For Each item In Pair.Value
          FileWriter.WriteLine("2" & LøpeNo.ToString.PadLeft(5, "0"c).Substring(0, 5) & item.Orders(0).GetCustomer.CustomerNo.ToString("0000000").Substring(0, 7) & item.Orders(0).InvoiceNo.ToString("0000000").Substring(0, 7) & item.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("ddMMyy") & item.Orders(0).DueDate.GetValueOrDefault(Now).ToString("ddMMyy") & (item.Amount * -100).ToString("00000000000").Substring(0, 11) & Space(37))
        Next
        LøpeNo += 1
      Next
    End If
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Writes a tab-separated file with three line kinds per invoice: KD for the customer, FH for the
  ''' invoice header, and FL for each order line. Empty fields are kept as consecutive tabs, so
  ''' every value stays in its column.
  ''' </summary>
  Private Shared Function GothiaFinansToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice), SetupFactoring As SetupFactoring) As String
    'filename:  SharedName_Date_AccountingJournalNo
    Dim InvoiceNos(InvoicesToSend.Count - 1) As Integer
    InvoicesToSend.Keys.CopyTo(InvoiceNos, 0)
    ' The file name is SharedName, then MMddyyyy, then the last two digits of the first invoice's
    ' journal number, joined with underscores and without an extension.
    Dim FilNavn As String = IO.Path.Combine(Path, Setup.SharedName & "_" & Now.ToString("MMddyyyy") & "_" & Right(InvoicesToSend(InvoiceNos(0)).Orders(0).AccountingJournalNo.ToString.PadLeft(2, "0"c), 2))
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding("iso-8859-1"))
    For Each Invoice In InvoicesToSend
      'Kunde
      Dim LineOne As New StringBuilder
      LineOne.Append("KD") ' linje type
      LineOne.Append(Chr(9))
      LineOne.Append(SetupFactoring.ClientNo) ' Klientnummer
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.CustomerNo) ' Kunde unique ID
      LineOne.Append(Chr(9))
      ' The organisation number is lowered and stripped of spaces and of the words mva, no and
      ' foretaksregisteret.
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.CompanyNo.ToLower.Replace(" ", "").Replace("mva", "").Replace("no", "").Replace("foretaksregisteret", "")) 'fnr/orgnr
      LineOne.Append(Chr(9))
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.Name) ' Firma
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingAddress) ' Adresse
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingZip) ' Postnummer
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingCity) ' Poststed
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.Telephone) ' Telefon 1
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.Phone) ' Telefon 2
      LineOne.Append(Chr(9))
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.Telefax) ' Fax
      LineOne.Append(Chr(9))
      LineOne.Append(Chr(9))
      LineOne.Append(Invoice.Value.Orders(0).GetCustomer.Email) ' E-postadresse
      LineOne.Append(Chr(9))
      ' A country with ID 0 is written as NO and Norge.
      If Invoice.Value.Orders(0).GetCustomer.MailingCountry.ID = 0 Then
        LineOne.Append("NO") ' Landskode
        LineOne.Append(Chr(9))
        LineOne.Append("Norge") ' Landsnavn
      Else
        LineOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingCountry.Alpha2) ' Landskode
        LineOne.Append(Chr(9))
        LineOne.Append(Invoice.Value.Orders(0).GetCustomer.MailingCountry.Name) ' Landsnavn
      End If
      LineOne.Append(Chr(9))
      LineOne.Append(0) ' Fakturagebyr
      LineOne.Append(Chr(9))
      LineOne.Append(Chr(9))
      LineOne.Append(Chr(9))
      LineOne.Append(Chr(9))
      LineOne.Append("1") ' Betingelse
      FileWriter.WriteLine(LineOne)
      'Faktura
      Dim LineTwo As New StringBuilder
      LineTwo.Append("FH")
      LineTwo.Append(Chr(9))
      LineTwo.Append(SetupFactoring.ClientNo) ' Klientnummer
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).GetCustomer.CustomerNo) ' Kundenummer
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Key)  ' Fakturanummer
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).KidCode) ' KID-nr
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now).ToString("yyyyMMdd")) ' Fakturadato
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).DueDate.GetValueOrDefault(Invoice.Value.Orders(0).InvoiceDate.GetValueOrDefault(Now)).ToString("yyyyMMdd")) ' Forfallsdato
      LineTwo.Append(Chr(9))
      LineTwo.Append(Chr(9)) ' Merknad
      ' For a credit note, the credited invoice numbers are taken from order Info texts matching
      ' Ref. faktura followed by digits, so Ref. faktura 1234 gives 1234. They are joined with
      ' commas without duplicates; for ordinary invoices the field stays empty.
      If Invoice.Value.Amount < 0 Then
        'Ved kreditnota inn(i Gothia): Legg inn faktanr. til postene som skal krediteres med komma mellom
        Dim Invoices As New List(Of String)
        For Each Order As Order In Invoice.Value.Orders
          Dim matches As Match = New Regex("Ref. faktura ([0-9]*)").Match(Order.Info)
          If matches.Success AndAlso Not Invoices.Contains(matches.Groups(1).Value) Then
            Invoices.Add(matches.Groups(1).Value)
          End If
        Next
        LineTwo.Append(Join(Invoices.ToArray, ",")) ' Kreditering av fakturanummer
      End If
      LineTwo.Append(Chr(9))
      LineTwo.Append(Chr(9)) ' Info, bla valutakode
      ' The gross amount in hundredths is written only for invoices without an exchange rate, and
      ' the currency ID only for those with one. The currency falls back to NOK when the rate is
      ' zero.
      If Invoice.Value.Orders(0).ExchangeRate = Decimal.Zero Then
        LineTwo.Append((Invoice.Value.Amount * 100).ToString("0"))
      End If
      LineTwo.Append(Chr(9)) ' Bruttobeloep
      LineTwo.Append(Chr(9))
      If Invoice.Value.Orders(0).ExchangeRate <> Decimal.Zero Then
        LineTwo.Append(Invoice.Value.Orders(0).GetCurrency.ID)
      End If
      LineTwo.Append(Chr(9))
      If Invoice.Value.Orders(0).ExchangeRate = Decimal.Zero Then
        LineTwo.Append("NOK") ' Valuta
      Else
        LineTwo.Append(Invoice.Value.Orders(0).CurrencyISO)
      End If
      LineTwo.Append(Chr(9))
      LineTwo.Append(1) ' Faktura, ikke kredit
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).Employee.Name) ' Salgsperson
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).YourRef) ' AnsvarsPerson
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).ID) ' Ordrenummer
      LineTwo.Append(Chr(9))
      LineTwo.Append((Invoice.Value.VatAmount * 100).ToString("0")) ' Moms
      LineTwo.Append(Chr(9)) ' RedusertMoms (aldri i bruk..)
      LineTwo.Append((Invoice.Value.NetAmount * 100).ToString("0")) 'NettoBeløp
      LineTwo.Append(Chr(9))
      LineTwo.Append(Chr(9))
      LineTwo.Append(Chr(9)) ' Prosjekt kan settes sammen av ordrenummer
      ' Both branches leave one tab after the rate area, so the delivery address columns stay
      ' aligned whether or not the rate and currency amount are present.
      If Invoice.Value.Orders(0).ExchangeRate <> Decimal.Zero Then
        LineTwo.Append((Invoice.Value.Orders(0).ExchangeRate * 100).ToString("0")) ' Kurs
        LineTwo.Append(Chr(9))
        LineTwo.Append((Invoice.Value.Orders(0).GetCurrencyValue(Invoice.Value.Amount).ToString("0"))) ' Valutabeløp
      Else
        LineTwo.Append(Chr(9)) ' Kurs
      End If
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).DeliveryAddress1) ' Leveringsadresse
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).DeliveryZip) ' Postnummer
      LineTwo.Append(Chr(9))
      LineTwo.Append(Invoice.Value.Orders(0).DeliveryCity) ' Poststed
      LineTwo.Append(Chr(9))
      LineTwo.Append(Chr(9))
      LineTwo.Append(Chr(9)) ' Merknad
      FileWriter.WriteLine(LineTwo)
      ' Line numbers run from 1 across all orders of the invoice, not per order.
      Dim Rader As Integer = 0
      For Each Order As Order In Invoice.Value.Orders
        For Each ol As OrderLine In Order.OrderLines
          Rader += 1
          'Faktura
          Dim LineThree As New StringBuilder
          LineThree.Append("FL")
          LineThree.Append(Chr(9))
          LineThree.Append(SetupFactoring.ClientNo) ' Klientnummer
          LineThree.Append(Chr(9))
          LineThree.Append(Invoice.Key) ' Fakturanummer
          LineThree.Append(Chr(9))
          LineThree.Append(Rader) ' Linjente..
          LineThree.Append(Chr(9))
          ' The text column packs quantity (6 characters), description (45), à and the discounted
          ' net price (10) into fixed widths inside the tab-separated line.
          LineThree.Append(String.Concat(ol.Count.ToString("0.###").PadLeft(6).Substring(0, 6), " ", ol.Description.PadRight(45).Substring(0, 45), " à ", ol.DiscountedNetPrice.ToString("n").PadLeft(10).Substring(0, 10))) 'Mengde, Beskrivelse, Pris
          LineThree.Append(Chr(9))
          LineThree.Append(ol.NetAmount.ToString("n").PadLeft(15).Substring(0, 15)) 'LineBeløp
          FileWriter.WriteLine(LineThree)
        Next
      Next
    Next
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Writes one tab-separated line per invoice in code page 1252. Each line holds customer data,
  ''' dates, salesperson, VAT, net and gross amounts with two decimals, the CustomerNo argument, the
  ''' invoice number, the customer number and the KID. The dates are read with .Value, so an invoice
  ''' without an invoice or due date throws.
  ''' </summary>
  Private Shared Function HokasToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice), CustomerNo As String) As String
    ' The name is the current minute plus .txt, the same pattern the other reminder writers use.
    ' Only one of them runs per call, and a rerun in the same minute replaces the file.
    Dim FilNavn As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding(1252))
    For Each Invoice In InvoicesToSend.Values
      FileWriter.Write(Invoice.Orders(0).Customer.Name)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).YourRef)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).Customer.MailingAddress)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).Customer.MailingZip & " " & Invoice.Orders(0).Customer.MailingCity)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).InvoiceDate.Value.ToString("dd.MM.yyyy"))
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).DueDate.Value.ToString("dd.MM.yyyy"))
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).Employee.Name)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.VatAmount.ToString("0.00"))
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.NetAmount.ToString("0.00"))
      FileWriter.Write(vbTab)
      FileWriter.Write((Invoice.NetAmount + Invoice.VatAmount).ToString("0.00"))
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).Reference)
      FileWriter.Write(vbTab)
      FileWriter.Write(CustomerNo)
      FileWriter.Write(vbTab)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).InvoiceNo)
      FileWriter.Write(vbTab)
      FileWriter.Write(Invoice.Orders(0).Customer.CustomerNo)
      FileWriter.Write(vbTab)
      FileWriter.Write(vbTab)
      FileWriter.WriteLine(Invoice.Orders(0).KidCode)
    Next
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Writes one fixed-width record per invoice in code page 1252. Each text field is padded and cut
  ''' to its width, so the positions are fixed.
  ''' </summary>
  Private Shared Function IkasToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice)) As String
    Dim FilNavn As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding(1252))
    For Each Invoice In InvoicesToSend.Values
      ' Kundenummer & Fakturanummer = Girnummmer
      FileWriter.Write(Invoice.Orders(0).Customer.CustomerNo.ToString("000000").Substring(0, 6))
      FileWriter.Write(Invoice.Orders(0).InvoiceNo.ToString("000000").Substring(0, 6))
      ' Fifteen blanks reserve the KID slot; the KID itself is written at the end of the record.
      FileWriter.Write(Space(15)) 'KID-nummer
      FileWriter.Write(Invoice.Orders(0).Customer.Name.PadRight(30).Substring(0, 30))
      FileWriter.Write(Invoice.Orders(0).Customer.MailingAddress.PadRight(30).Substring(0, 30))
      FileWriter.Write(Invoice.Orders(0).Customer.MailingAddress2.PadRight(30).Substring(0, 30))
      FileWriter.Write(Invoice.Orders(0).Customer.MailingZip.PadRight(4).Substring(0, 4))
      FileWriter.Write(Invoice.Orders(0).Customer.MailingCity.PadRight(30).Substring(0, 30))
      FileWriter.Write(Invoice.Orders(0).Customer.CompanyNo.PadRight(11).Substring(0, 11))
      FileWriter.Write(Invoice.Orders(0).Customer.Telephone.PadRight(10).Substring(0, 10))
      FileWriter.Write(Invoice.Orders(0).Customer.Phone.PadRight(10).Substring(0, 10))
      FileWriter.Write(Invoice.Orders(0).InvoiceDate.Value.ToString("ddMMyy"))
      FileWriter.Write(Invoice.Orders(0).DueDate.Value.ToString("ddMMyy"))
      FileWriter.Write("0000") '4 Terminbetingelser
      ' The gross amount is written in hundredths, 10 characters wide either way: 1250.00 becomes
      ' 0000125000 and -1250.00 becomes -000125000.
      FileWriter.Write(((Invoice.NetAmount + Invoice.VatAmount) * 100).ToString("0000000000;-000000000")) '10 Terminbeløp
      FileWriter.Write(Invoice.Orders(0).Reference.PadRight(30).Substring(0, 30)) '30 Bestillerens ref
      FileWriter.Write("      ") '6 Bestillerens ordrenummer
      FileWriter.Write(Invoice.Orders(0).Employee.Name.PadRight(3).Substring(0, 3))
      FileWriter.Write(Invoice.Orders(0).YourRef.PadRight(30).Substring(0, 30)) '30 Bestillerens ref
      FileWriter.WriteLine(Invoice.Orders(0).KidCode.PadRight(25).Substring(0, 25)) ' Betalingsreferanse
    Next
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Writes a semicolon-separated file in code page 1252 with one HEADER block per order, not per
  ''' invoice, each followed by a ROW per order line.
  ''' </summary>
  Private Shared Function IFSToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice)) As String
    ' NF fixes a point as the decimal separator and no grouping, so 2.5 is written as 2.5 whatever
    ' the current culture is.
    Dim NF As New System.Globalization.NumberFormatInfo With {.NumberDecimalDigits = 2, .NumberDecimalSeparator = ".", .NumberGroupSeparator = "", .NegativeSign = "-"}
    Dim FilNavn As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding(1252))
    For Each Invoice As Invoice In InvoicesToSend.Values
      For Each Order As Order In Invoice.Orders
        'HEADER
        FileWriter.Write("HEADER") ' 0 BLOKK TYPE
        FileWriter.Write(";")
        FileWriter.Write("1") ' 1 Versjonsnr
        FileWriter.Write(";")
        FileWriter.Write("MAD") ' 2 ProgramK (Ukjent program)
        FileWriter.Write(";")
        FileWriter.Write(Order.Customer.CustomerNo) ' 3 Kundens kod
        FileWriter.Write(";")
        FileWriter.Write(Order.Customer.Name) ' 4 Kundens navn
        FileWriter.Write(";")
        FileWriter.Write(Order.Customer.MailingAddress) ' 5 Kundens adresse (for sending av PDF)
        FileWriter.Write(";")
        FileWriter.Write(Order.Customer.MailingAddress2) ' 6 Kundens adresse (for sending av PDF)
        FileWriter.Write(";")
        FileWriter.Write(Order.Customer.MailingZip) ' 7 Sendes postnr (for sending av PDF)
        FileWriter.Write(";")
        FileWriter.Write(Order.Customer.MailingCity) ' 8 Poststed (for sending av PDF)
        FileWriter.Write(";")
        FileWriter.Write(Order.YourRef) ' 9 Referanse b/s
        FileWriter.Write(";")
        FileWriter.Write("BU") ' 10 Brevtype (BU - ordrebekreftelse, OF - Tilbud, FA - faktura frakt, FI - faktura inkl frakt)
        FileWriter.Write(";")
        FileWriter.Write(Order.Reference) ' 11 Vårt prosjekt
        FileWriter.Write(";")
        FileWriter.Write(Order.OrderDate.ToString("yyyyMMdd")) ' 12 Ordredato
        FileWriter.Write(";")
        FileWriter.Write(Order.ID) ' 13 Ordrenr
        FileWriter.Write(";")
        FileWriter.Write("NO") ' 14 NettSide med vanlig webGUI
        FileWriter.Write(";")
        ' This run of separators leaves the remaining header fields empty while keeping the field
        ' count.
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.Write(";")
        FileWriter.WriteLine(";")
        ' Row numbers start at 2, the second field starts at 1 for the first line, and the order
        ' date is written as the delivery date.
        For index = 0 To Order.OrderLines.Count - 1
          FileWriter.Write("ROW") ' 0 BlokkType
          FileWriter.Write(";")
          FileWriter.Write(index + 2) ' 1 Linjenummer
          FileWriter.Write(";")
          FileWriter.Write(index + 1) ' 2 Artikkel Nummber
          FileWriter.Write(";")
          FileWriter.Write(Order.OrderLines(index).ArticleNo) ' 3 Artikkel Kode
          FileWriter.Write(";")
          FileWriter.Write(Order.OrderLines(index).Count.ToString("0.##", NF)) ' 4 Antall
          FileWriter.Write(";")
          FileWriter.Write(Order.OrderLines(index).Discount.ToString("0.##", NF)) ' 5 Rabatt
          FileWriter.Write(";")
          FileWriter.Write(Order.OrderLines(index).Info) ' 6 Tekst 1
          FileWriter.Write(";")
          FileWriter.WriteLine(Order.OrderDate.ToString("yyyyMMdd")) ' 7 Leveringsdato
        Next
      Next
    Next
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Builds a fixed-width file in code page 1252 with the Mid statement on blank strings. Each
  ''' value overwrites its 1-based positions and the record length never changes: a longer value is
  ''' cut to the given width, and a shorter one leaves blanks.
  ''' </summary>
  Private Shared Function PredatorToDisk(Path As String, InvoicesToSend As Dictionary(Of Integer, Invoice)) As String
    Dim FilNavn As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & ".txt")
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding(1252))
    ' Customer IDs already written, so an A record appears once per customer, just before that
    ' customer's first F record.
    Dim HasWrittenCustomers As New List(Of Integer)
    For Each Invoice In InvoicesToSend.Values
      If Not HasWrittenCustomers.Contains(Invoice.Orders(0).GetCustomer.ID) Then
        HasWrittenCustomers.Add(Invoice.Orders(0).GetCustomer.ID)
        Dim LineOne As String = Space(438)
        Mid(LineOne, 1) = "A"
        ' The customer number is zero-padded to 9 digits and placed from position 2.
        Mid(LineOne, 2) = Invoice.Orders(0).GetCustomer.CustomerNo.ToString.PadLeft(9, "0"c)
        Mid(LineOne, 44, 30) = Invoice.Orders(0).GetCustomer.Name ' Firmanavn
        Mid(LineOne, 74, 30) = Invoice.Orders(0).GetCustomer.MailingAddress ' Adresse
        Mid(LineOne, 104, 30) = Invoice.Orders(0).GetCustomer.MailingAddress2
        Mid(LineOne, 204, 7) = Invoice.Orders(0).GetCustomer.MailingZip
        Mid(LineOne, 211, 30) = Invoice.Orders(0).GetCustomer.MailingCity ' Poststed
        Mid(LineOne, 241, 11) = UBL.GetOnlyDigits(Invoice.Orders(0).GetCustomer.CompanyNo)
        Mid(LineOne, 252, 10) = Invoice.Orders(0).GetCustomer.Telephone
        Mid(LineOne, 262, 10) = Invoice.Orders(0).GetCustomer.Phone
        ' The country code defaults to NO when Alpha2 is empty.
        Mid(LineOne, 282, 2) = If(Invoice.Orders(0).GetCustomer.MailingCountry.Alpha2 <> String.Empty, Invoice.Orders(0).GetCustomer.MailingCountry.Alpha2, "NO")
        Mid(LineOne, 284, 39) = Invoice.Orders(0).GetCustomer.Email
        Mid(LineOne, 323, 30) = Invoice.Orders(0).GetCustomer.Contact
        ' B is set at position 356 only when the organisation number yields exactly 9 digits.
        If UBL.GetOnlyDigits(Invoice.Orders(0).GetCustomer.CompanyNo).Length = 9 Then Mid(LineOne, 356, 1) = "B" ' "B" = If company exists, "N" = if company exists, but it's new
        Mid(LineOne, 372, 3) = Invoice.Orders(0).GetCustomer.Currency.ISO
        FileWriter.WriteLine(LineOne) ' Kunde
      End If
      Dim LineTwo As String = Space(196)
      Mid(LineTwo, 1) = "F"
      Mid(LineTwo, 2, 9) = Invoice.Orders(0).InvoiceNo.ToString
      Mid(LineTwo, 11, 8) = Invoice.Orders(0).InvoiceDate.Value.ToString("yyyyMMdd") ' Fakturadato
      Mid(LineTwo, 19, 8) = Invoice.Orders(0).DueDate.Value.ToString("yyyyMMdd") ' Forfallsdato
      Mid(LineTwo, 27, 4) = "0700"
      ' The reference and the salesperson are filled in only when the invoice has a single order.
      If Invoice.Orders.Count = 1 Then
        Mid(LineTwo, 41, 30) = Invoice.Orders(0).Reference
        Mid(LineTwo, 91, 15) = Invoice.Orders(0).Employee.Name
      End If
      ' With an exchange rate, the amount is the sum of each order's currency value in hundredths,
      ' and the rate is Amount divided by that sum times 1,000,000. For example, 1100 against 100
      ' gives 0011000000; a zero currency sum writes a rate of 0.
      If Not Invoice.Orders(0).ExchangeRate = Decimal.Zero Then
        Dim ValutaSum As Decimal = Decimal.Zero
        For Each order As Order In Invoice.Orders
          ValutaSum += order.GetCurrencyValue(order.Amount)
        Next
        Mid(LineTwo, 31, 10) = (ValutaSum * 100).ToString("0000000000;-000000000")
        Mid(LineTwo, 157, 3) = Invoice.Orders(0).CurrencyISO
        Dim Rate As Decimal = Decimal.Zero
        If Not ValutaSum = Decimal.Zero Then Rate = (Invoice.Amount / ValutaSum) * 1000000
        Mid(LineTwo, 160, 10) = Rate.ToString("0000000000")
      Else
        ' Without a rate, the invoice Amount in hundredths is used, and the format keeps 10
        ' characters, so -1250.00 becomes -000125000.
        Mid(LineTwo, 31, 10) = (Invoice.Amount * 100).ToString("0000000000;-000000000")
      End If
      Mid(LineTwo, 106, 25) = Invoice.Orders(0).KidCode
      ' The flag becomes true when any grouped order has ExcludeReminders set.
      Dim HasDeliveryToDifferentLand As Boolean = False
      For Each Order As Order In Invoice.Orders
        If Order.ExcludeReminders Then
          HasDeliveryToDifferentLand = True
          Exit For
        End If
      Next
      ' 614 is written at position 170 when the customer or any of its orders is excluded from
      ' reminders.
      If Invoice.Orders(0).GetCustomer.ExcludeReminders OrElse HasDeliveryToDifferentLand Then
        Mid(LineTwo, 170, 3) = "614"
      End If
      FileWriter.WriteLine(LineTwo) ' Faktura
    Next
    FileWriter.Close()
    Return FilNavn
  End Function

  ''' <summary>
  ''' Writes one tab-separated line per deposit in code page 1252. The -Innbetalinger suffix keeps
  ''' the file name apart from invoice files written in the same minute.
  ''' </summary>
  Private Shared Function HokasDepositsToDisk(Path As String, Deposits As SmartList(Of Deposit), CustomerNo As String) As String
    ' A point as decimal separator, so amounts read 1250.00 whatever the current culture is.
    Dim NF As New System.Globalization.NumberFormatInfo With {.NumberDecimalDigits = 2, .NumberDecimalSeparator = ".", .NumberGroupSeparator = "", .NegativeSign = "-"}
    Dim FilNavn As String = IO.Path.Combine(Path, Now.ToString("yyyyMMdd-HHmm") & "-Innbetalinger.txt")
    Dim FileWriter As New StreamWriter(FilNavn, False, Encoding.GetEncoding(1252))
    For Each Deposit In Deposits
      ' Kolonne 1: - Hokas kundenummer
      ' Kolonne 2: - Fakturanummer
      ' Kolonne 3: - Fakturadato
      ' Kolonne 4: - Innbetalt dato
      ' Kolonne 5: - Kundens firmanavn
      ' Kolonne 6: - Kundens kundenummer
      ' Kolonne 7: - Beløpet
      FileWriter.Write(CustomerNo)
      FileWriter.Write(vbTab)
      FileWriter.Write(Deposit.InvoiceNo)
      FileWriter.Write(vbTab)
      ' Looks up the invoice by number with a filter string. If none is found, or it has no
      ' invoice date, the deposit date is written in its place.
      Dim Invoices As New SmartList(Of Order)("Ordertype=2 and InvoiceNo=" & Deposit.InvoiceNo)
      If Invoices.Count > 0 AndAlso Invoices(0).InvoiceDate.HasValue Then
        FileWriter.Write(Invoices(0).InvoiceDate.Value.ToString("dd.MM.yy"))
      Else
        FileWriter.Write(Deposit.DepositDate.ToString("dd.MM.yy"))
      End If
      FileWriter.Write(vbTab)
      FileWriter.Write(Deposit.DepositDate.ToString("dd.MM.yy"))
      FileWriter.Write(vbTab)
      FileWriter.Write(Deposit.Customer.Name)
      FileWriter.Write(vbTab)
      FileWriter.Write(Deposit.Customer.CustomerNo)
      FileWriter.Write(vbTab)
      FileWriter.WriteLine(Deposit.Amount.ToString("0.00", NF))
    Next
    FileWriter.Close()
    Return FilNavn
  End Function

End Class
