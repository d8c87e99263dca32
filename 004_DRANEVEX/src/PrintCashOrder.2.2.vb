' Produces customer-facing output for the current order: it emails the cash receipt as a PDF
' attachment through Simple MAPI, prints article labels for paid order lines, and prints return
' notes. Return notes go either to an active OPOS printer or through a PrintDocument. The
' return-note methods share the fields mOrderLines, mCurrentLine, mCurrentPos, mSetup,
' mSetupPrinting and mImage. The entry methods fill these fields, and ReturnNote_PrintPage reads
' them page by page, moving mCurrentPos through a line's copies and mCurrentLine through the
' lines.
Imports C1.C1Pdf
Imports C1.C1Pdf.Style
Imports C1.C1Pdf.Text
Imports System.Linq
Imports System.Globalization
Imports System.Drawing.Printing
Imports DRANEVEX.ModCashOrder

Partial Public Class PrintCashOrder


  ''' <summary>
  ''' Saves the PDF to a temp file and mails it to the customer's Email, or to Email2 when Email is
  ''' empty. If GetCashOrderPdf returns Nothing, nothing is saved and the zero-byte file made by
  ''' GetTempFileName is attached instead.
  ''' </summary>
  Public Sub EmailReceipt(printer As String)
    Dim fileName As String = System.IO.Path.GetTempFileName
    GetCashOrderPdf(printer)?.Save(fileName)

    ' The attachment gets a display name built from the order ID, while PathName points at the
    ' temp file, so the recipient never sees the .tmp name.
    Dim fileInfo(0) As PELLANOR.SimpleMapi.FileInfo
    fileInfo(0).FileName = "CashReceipt_" & mOrder.ID & ".pdf"
    ' Replaces every character that is invalid in a file name with a space, so the display name
    ' stays a legal file name.
    For Each c In System.IO.Path.GetInvalidFileNameChars()
      fileInfo(0).FileName = fileInfo(0).FileName.Replace(c, " ")
    Next
    fileInfo(0).PathName = fileName

    If PELLANOR.SimpleMapi.SendMail(If(String.IsNullOrEmpty(mOrder.Customer.Email), mOrder.Customer.Email2, mOrder.Customer.Email), String.Empty, "Kontantkvittering", "Her er kvitteringen din i PDF", fileInfo) = False Then
      ' On failure the MAPI error text is shown, except when it equals this one specific message,
      ' which is silently ignored.
      If PELLANOR.SimpleMapi.Error <> "Bruker avbrøt sending" Then
        MsgBox(PELLANOR.SimpleMapi.Error)
      End If
    Else
      ' The ManualCashReceipt log entry is written only after a successful send.
      DRANEVEX.Log.WriteLog(LogTypeEnum.ManualCashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, ModCashOrder.GetCashReceipt(LogTypeEnum.ManualCashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
    End If

    ' Runs after both success and failure of the send.
    IO.File.Delete(fileName)
  End Sub

  ''' <summary>
  ''' Collects labels from every order line and its sub-lines, then prints them in one batch with
  ''' the setup's article label layout.
  ''' </summary>
  Public Sub PrintArticleLabels(ByVal printer As String)
    If mSetup Is Nothing Then mSetup = New Setup
    Dim label As New PrintArticleLabel
    For Each o In mOrder.OrderLines
      AddOrderlineLabels(o, label)
    Next
    label.PrintLabels(printer, mSetup.ArticleLabelLayout, False, False, True)
    label = Nothing
  End Sub

  ''' <summary>
  ''' Adds a label only for articles set to WhenPayed or WhenPayedOrParked, passing the count
  ''' rounded up (2.3 becomes 3). Sub-lines are visited whether or not their parent qualified.
  ''' </summary>
  Private Sub AddOrderlineLabels(o As OrderLine, label As PrintArticleLabel)
    If o.Article.PrintLabels = ArticleLabelPrint.WhenPayed Or o.Article.PrintLabels = ArticleLabelPrint.WhenPayedOrParked Then
      label.ArticleLabels.Add(New ArticleLabel(o.Article, CInt(Decimal.Ceiling(o.Count)), o))
    End If
    For Each osub In o.SubOrderLines
      AddOrderlineLabels(osub, label)
    Next
  End Sub


  ''' <summary>
  ''' Prints return notes for one saved order line. An invalid printer name raises a
  ''' WarningException here, whereas the private overload falls back to the default printer.
  ''' </summary>
  Public Sub PrintReturnNote(orderLine As OrderLine, printer As String)
    If orderLine Is Nothing Then Throw New System.ComponentModel.WarningException("Ingen ordrelinje er valgt for utskrift av byttelapp")
    If orderLine.ID = 0 Then Throw New System.ComponentModel.WarningException("Kan ikke skrive byttelapp for ulagret ordrelinje. Lagre og prøv på nytt.")

    If mSetup Is Nothing Then mSetup = New Setup
    If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
    If mSetup.LocalLogo IsNot Nothing Then mImage = mSetup.LocalLogo Else mImage = mSetup.Logo

    ' ReturnNote_PrintPage reads mOrderLines at mCurrentLine, so the single line is wrapped in a
    ' list.
    mOrderLines = New PELLANOR.SmartList(Of OrderLine)
    mOrderLines.Add(orderLine)
    mCurrentLine = 0

    ' An empty printer name or the shared cash printer routes output to OPOS when it is active,
    ' with one note per unit of the rounded-up count. Otherwise printing falls through to the
    ' PrintDocument path.
    If String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer Then
      If OposPrinter.IsActive Then
        For i As Integer = 1 To CInt(Decimal.Ceiling(orderLine.Count))
          ReturnNote_OPOS(OposPrinter.Printer)
        Next
        Exit Sub
      End If
    End If
    mPrintDocument = New PrintDocument
    mPrintDocument.PrintController = New StandardPrintController() 'Suppress printer unavailable dialog
    mPrintDocument.DocumentName = "Byttelapp"
    mPrintDocument.PrinterSettings.PrinterName = printer
    If Not mPrintDocument.PrinterSettings.IsValid Then
      Throw New System.ComponentModel.WarningException("""" & printer & """ er ikke en gyldig skriver")
    End If
    ' Print keeps raising PrintPage for as long as the handler sets HasMorePages.
    AddHandler mPrintDocument.PrintPage, AddressOf ReturnNote_PrintPage
    mPrintDocument.Print()
  End Sub

  ''' <summary>
  ''' Prints return notes for every order line flagged as Gift and does nothing when there are none.
  ''' An invalid printer name is cleared, so the PrintDocument uses the default printer.
  ''' </summary>
  Private Sub PrintReturnNote(ByVal Printer As String)
    mOrderLines = New PELLANOR.SmartList(Of OrderLine)
    For Each ol In mOrder.OrderLines
      If ol.Gift Then
        mOrderLines.Add(ol)
      End If
    Next
    If mOrderLines.Count > 0 Then
      If mSetup Is Nothing Then mSetup = New Setup
      If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
      If mSetup.LocalLogo IsNot Nothing Then mImage = mSetup.LocalLogo Else mImage = mSetup.Logo

      If String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer Then
        If OposPrinter.IsActive Then
          mCurrentLine = 0
          ' Prints one OPOS note per unit of each gift line's rounded-up count, so counts 1 and
          ' 2.5 give 1 + 3 = 4 notes.
          While mCurrentLine <= mOrderLines.Count - 1
            For i As Integer = 1 To CInt(Decimal.Ceiling(mOrderLines(mCurrentLine).Count))
              ReturnNote_OPOS(OposPrinter.Printer)
            Next
            mCurrentLine += 1
          End While
          Exit Sub
        End If
      End If
      mPrintDocument = New PrintDocument
      mPrintDocument.PrintController = New StandardPrintController() 'Suppress printer unavailable dialog
      mPrintDocument.DocumentName = "Byttelapp"
      mPrintDocument.PrinterSettings.PrinterName = Printer
      If Not mPrintDocument.PrinterSettings.IsValid Then mPrintDocument.PrinterSettings.PrinterName = Nothing
      AddHandler mPrintDocument.PrintPage, AddressOf ReturnNote_PrintPage
      mPrintDocument.Print()
    End If
  End Sub

  ''' <summary>
  ''' Draws one note per page: logo and company header, title, order details, the line's article
  ''' number, description and info, the configured note text, and a Code 128 barcode. It then
  ''' decides whether another page follows.
  ''' </summary>
  Private Sub ReturnNote_PrintPage(sender As Object, e As PrintPageEventArgs)
    ' Falls back to the culture with LCID 1044 for resource strings and the date format when no
    ' culture is set.
    If mCulture Is Nothing Then mCulture = CultureInfo.GetCultureInfo(1044)

    Dim printFont As New Drawing.Font("Arial", 10, Drawing.FontStyle.Regular)
    Dim centerFormat As New Drawing.StringFormat() With {.Alignment = Drawing.StringAlignment.Center}
    Dim rightFormat As New Drawing.StringFormat() With {.Alignment = Drawing.StringAlignment.Far, .FormatFlags = 0}
    Dim printFontBig As New Drawing.Font("Arial", 12, Drawing.FontStyle.Bold)
    Dim printFontSmall As New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular)

    'Y settes etter hver utskriftsoperasjon pixelrader ned. X vil alltid være 0 - Hardkodet - normal marg mot venstre på utskriftsområdet.
    Dim y As Integer = 0
    Dim leftMargin As Integer = 0
    Dim rightMargin As Integer = CInt(e.Graphics.VisibleClipBounds.Width)
    Dim logoHeight As Integer = 80

    Dim phoneFax As String

    If mImage IsNot Nothing Then
      ' Scales the logo to a height of 80 while keeping its aspect ratio. If the width exceeds
      ' 280, it is capped at 260 and the height is recomputed: a 400x100 image gives w = 320, then
      ' w = 260 and logoHeight = 65.
      Dim w As Integer = CInt((logoHeight * mImage.Width) / mImage.Height)
      If w > (280) Then
        w = 260
        logoHeight = CInt((w * mImage.Height) / mImage.Width)
      End If
      Dim pos As Integer = CInt(((rightMargin - leftMargin) / 2) - (w / 2) + leftMargin)
      e.Graphics.DrawImage(mImage, New Drawing.RectangleF(pos, y, w, logoHeight))
      y += logoHeight
    End If

    e.Graphics.DrawString(mSetup.Name, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(leftMargin, y, rightMargin, printFont.Height), centerFormat) : y += printFont.Height
    If mSetup.Name2 <> String.Empty Then e.Graphics.DrawString(mSetup.Name2, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(leftMargin, y, rightMargin, printFont.Height), centerFormat) : y += printFont.Height
    e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(leftMargin, y, rightMargin, printFont.Height), centerFormat) : y += printFont.Height

    phoneFax = String.Empty
    ' Combines phone and fax from whichever is set. The line is omitted when both are empty.
    If mSetup.Telephone <> String.Empty Then phoneFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
    If mSetup.Telefax <> String.Empty Then
      If phoneFax <> String.Empty Then
        phoneFax &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      Else
        phoneFax = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      End If
    End If
    If phoneFax <> String.Empty Then
      e.Graphics.DrawString(phoneFax, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(leftMargin, y, rightMargin, printFont.Height), centerFormat)
      y += printFont.Height
    End If
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(leftMargin, y, rightMargin, printFont.Height), centerFormat) : y += printFont.Height
    y += 5

    'Overskrifter
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnNote", mCulture), printFontBig, Drawing.Brushes.Black, New Drawing.RectangleF(leftMargin, y, rightMargin, printFontBig.Height), centerFormat) : y += printFontBig.Height
    y += 5
    e.Graphics.DrawLine(Drawing.Pens.Black, leftMargin, y, rightMargin, y) : y += 1
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture), printFont, Drawing.Brushes.Black, 0, y)
    ' The order number is right-aligned in a fixed box 130 wide starting at x 150, independent of
    ' the page width.
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrderLines(mCurrentLine).Order.ID, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(150, y, 130, printFont.Height), rightFormat)
    y += printFont.Height

    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Customer.Name, printFont, Drawing.Brushes.Black, 0, y)
    y += printFont.Height
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Employee.Name, printFont, Drawing.Brushes.Black, 0, y)
    y += printFont.Height

    e.Graphics.DrawLine(Drawing.Pens.Black, leftMargin, y, rightMargin, y) : y += 1

    e.Graphics.DrawString(mOrderLines(mCurrentLine).ArticleNo, printFont, Drawing.Brushes.Black, 0, y)
    y += printFont.Height
    e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, printFont, Drawing.Brushes.Black, 0, y)
    y += printFont.Height

    If Not String.IsNullOrWhiteSpace(mOrderLines(mCurrentLine).Info) Then
      ' Info is wrapped to the page width less 20 and indented by 10, and y advances by the
      ' measured height so the following content does not overlap it.
      Dim size As Drawing.SizeF = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Info, printFontSmall, rightMargin - 20)
      e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, printFontSmall, Drawing.Brushes.Black, New Drawing.RectangleF(New Drawing.PointF(10, y), size))
      y += size.Height
    End If

    y += 10

    If mSetupPrinting.ReturnNoteText <> String.Empty Then
      e.Graphics.DrawLine(Drawing.Pens.Black, leftMargin, y, rightMargin, y)
      y += 4
      ' Field and date codes in the configured text are filled from the order, using its invoice
      ' date or, when it has none, the current time.
      Dim text As String = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReturnNoteText, mOrderLines(mCurrentLine).Order, mOrderLines(mCurrentLine).Order.InvoiceDate.GetValueOrDefault(Now))
      Dim size As Drawing.SizeF = e.Graphics.MeasureString(text, printFont, rightMargin - 20)
      e.Graphics.DrawString(text, printFont, Drawing.Brushes.Black, New Drawing.RectangleF(New Drawing.PointF(10, y), size))
      y += size.Height + 4
      e.Graphics.DrawLine(Drawing.Pens.Black, leftMargin, y, rightMargin, y)
      y += 10
    End If


    Dim s As String
    ' WithArticleNoAndPrice builds the payload from the first SizeColor EAN lu, else the article's
    ' first EAN, else the article number. The code is prefixed by its two-digit length and
    ' followed by the unit price times 167, rounded away from zero. A 13-digit EAN with Amount 300
    ' and Count 2 gives "%R013" + EAN + "25050". Every other type encodes the line ID.
    Select Case mSetupPrinting.ReturnNoteType
      Case ReturnNoteTypeEnum.WithArticleNoAndPrice
        If mOrderLines(mCurrentLine).SizeColor.ID > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos.Count > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos(0).lu <> String.Empty Then
          s = "%R0" & mOrderLines(mCurrentLine).SizeColor.EanNos(0).lu.Length.ToString("00") & mOrderLines(mCurrentLine).SizeColor.EanNos(0).lu & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
        ElseIf mOrderLines(mCurrentLine).Article.FirstEanNo <> String.Empty Then
          s = "%R0" & mOrderLines(mCurrentLine).Article.FirstEanNo.Length.ToString("00") & mOrderLines(mCurrentLine).Article.FirstEanNo & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
        Else
          s = "%R0" & mOrderLines(mCurrentLine).ArticleNo.Length.ToString("00") & mOrderLines(mCurrentLine).ArticleNo & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
        End If
      Case Else ' ReturnNoteTypeEnum.WithOrderLineID
        s = "%R" & mOrderLines(mCurrentLine).ID
    End Select
    ' For a custom resolution whose X DPI is not a multiple of 100, GetCode128 receives px = DpiX
    ' / 100 instead of 1, and the bitmap is given the graphics DPI. At 203 DPI, px = 2 and the
    ' image is drawn at x ≈ 4.93.
    If e.PageSettings.PrinterResolution.Kind = Drawing.Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
      Dim px As Integer = CInt(e.Graphics.DpiX / 100)
      Dim bm As Drawing.Bitmap = PELLANOR.Code128.GetCode128(s, 30, px, False, False)
      bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
      e.Graphics.DrawImage(bm, New Drawing.PointF((100 / e.Graphics.DpiX) * 5 * px, y))
    Else
      e.Graphics.DrawImage(PELLANOR.Code128.GetCode128(s, 30, 1, False, False), 5, y)
    End If
    y += 25

    e.Graphics.DrawString("ID: " & mOrderLines(mCurrentLine).ID, printFont, Drawing.Brushes.Black, 0, y)

    ' A further copy of the same line follows while mCurrentPos is below the rounded-up count
    ' minus one; after that comes the next line with mCurrentPos reset to 0. After the last copy
    ' of the last line, HasMorePages stays False. A count of 2 prints pages at mCurrentPos 0 and
    ' 1.
    If mCurrentPos < Decimal.Ceiling(mOrderLines(mCurrentLine).Count) - 1 Then
      mCurrentPos += 1
      e.HasMorePages = True
    Else
      If mCurrentLine < mOrderLines.Count - 1 Then
        mCurrentLine += 1
        mCurrentPos = 0
        e.HasMorePages = True
      End If
    End If

  End Sub

End Class
