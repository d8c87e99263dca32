' Produces printed and e-mailed output for one cash order: a PDF receipt sent through SimpleMapi,
' article labels for its lines, and exchange notes with a Code128 barcode per sold unit. The class
' keeps state in fields that every method shares: the order, lazily created setup objects, the
' list of lines to print, the logo and a page cursor. Each exchange-note entry point fills those
' fields first. It then either builds text for the OPOS receipt printer, one call per note, or
' starts a PrintDocument whose PrintPage handler uses mCurrentLine and mCurrentPos to step through
' lines and units. mOrder must be set before the order-based methods run.
Imports DRANEVEX.My.Resources
Imports PELLANOR
Imports RelayClient.CashRegister
Imports Microsoft.PointOfService
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports RelayShared

Partial Public Class PrintCashOrder
#Region "Member variables"
#End Region
    ''' <summary>
    ''' Writes the PDF to a fresh temp file, attaches it under a sanitized name, mails it to the
    ''' customer, and deletes the temp file at the end whether or not sending succeeded.
    ''' </summary>
    Public Sub EmailReceipt(printer As String)
        Dim strPdf As String = System.IO.Path.GetTempFileName
        Dim pdf = GetCashOrderPdf(printer)
        If pdf IsNot Nothing Then pdf.Save(strPdf)
        ' SimpleMapi takes an array of attachments; this one has a single slot.
        Dim fileinfo(0) As SimpleMapi.FileInfo
        fileinfo(0).FileName = "CashReceipt_" & CStr(mOrder.ID) & ".pdf"
        ' Any character that is invalid in a file name becomes a space, so the attachment name
        ' stays usable whatever the order ID renders as.
        For Each invalidChar In IO.Path.GetInvalidFileNameChars
            fileinfo(0).FileName = fileinfo(0).FileName.Replace(invalidChar, " ")
        Next
        fileinfo(0).PathName = strPdf
        ' The recipient is Email, or Email2 when Email is null or empty; a successful send is
        ' logged as a manual cash receipt for this order and its amount.
        If SimpleMapi.SendMail(If(String.IsNullOrEmpty(mOrder.Customer.Email), mOrder.Customer.Email2, mOrder.Customer.Email), String.Empty, "Kontantkvittering", "Her er kvitteringen din i PDF", fileinfo) Then
            Log.WriteLog(LogTypeEnum.ManualCashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.ManualCashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Else
            ' One specific error text from SimpleMapi is not shown to the user; every other
            ' error appears in a message box.
            If SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(SimpleMapi.Error)
        End If
        System.IO.File.Delete(strPdf)
    End Sub
    ''' <summary>
    ''' Collects labels for every order line and its nested sub-lines, then prints them in one
    ''' batch with the store's label layout.
    ''' </summary>
    Public Sub PrintArticleLabels(printer As String)
        If mSetup Is Nothing Then mSetup = New Setup
        Dim printLabels As New PrintArticleLabel
        For Each ol In mOrder.OrderLines
            AddOrderlineLabels(ol, printLabels)
        Next
        printLabels.PrintLabels(printer, mSetup.ArticleLabelLayout, False, False, True)
        printLabels = Nothing
    End Sub
    ''' <summary>
    ''' Recursive walk: the line itself gets labels only when its article is set to print labels
    ''' on payment (with or without parking), and every sub-line is visited whatever the
    ''' parent's setting. The quantity is rounded up, so a count of 1.2 gives 2 labels.
    ''' </summary>
    Private Sub AddOrderlineLabels(o As OrderLine, label As PrintArticleLabel)
        If o.Article.PrintLabels = ArticleLabelPrint.WhenPayed OrElse o.Article.PrintLabels = ArticleLabelPrint.WhenPayedOrParked Then
            label.ArticleLabels.Add(New ArticleLabel(o.Article, Convert.ToInt32(Decimal.Ceiling(o.Count)), o))
        End If
        For Each ol In o.SubOrderLines
            AddOrderlineLabels(ol, label)
        Next
    End Sub
#Region "ReturnNote"
    ''' <summary>
    ''' Prints exchange notes for one chosen line, one note per started unit. The line must
    ''' already be saved (ID not 0) because the barcode or ID text on the note refers to it.
    ''' </summary>
    Public Sub PrintReturnNote(orderLine As OrderLine, printer As String)
        If orderLine Is Nothing Then Throw New WarningException("Ingen ordrelinje er valgt for utskrift av byttelapp")
        If orderLine.ID = 0 Then Throw New WarningException("Kan ikke skrive byttelapp for ulagret ordrelinje. Lagre og prøv på nytt.")
        If mSetup Is Nothing Then mSetup = New Setup
        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
        ' The logo is resolved here because ReturnNote_PrintPage only reads mImage.
        If mSetup.LocalLogo IsNot Nothing Then mImage = mSetup.LocalLogo Else mImage = mSetup.Logo
        mOrderLines = New SmartList(Of OrderLine)
        mOrderLines.Add(orderLine)
        mCurrentLine = 0
        ' A blank printer name or the shared cash printer, with an active OPOS printer, sends
        ' the notes to the receipt printer; any other name goes through Windows printing. For
        ' a count of 2.5 the loop runs 3 times.
        If (String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer) AndAlso OposPrinter.IsActive Then
            For i = 1 To Convert.ToInt32(Decimal.Ceiling(orderLine.Count))
                ReturnNote_OPOS(OposPrinter.Printer)
            Next
        Else
            ' The standard print controller prints without the progress dialog; the PrintPage
            ' handler then emits one page per unit.
            mPrintDocument = New Printing.PrintDocument
            mPrintDocument.PrintController = New System.Drawing.Printing.StandardPrintController
            mPrintDocument.DocumentName = "Byttelapp"
            mPrintDocument.PrinterSettings.PrinterName = printer
            ' An unknown printer name is rejected here, before any page is produced.
            If mPrintDocument.PrinterSettings.IsValid = False Then Throw New WarningException($"""{printer}"" er ikke en gyldig skriver")
            AddHandler mPrintDocument.PrintPage, AddressOf ReturnNote_PrintPage
            mPrintDocument.Print()
        End If
    End Sub
    ''' <summary>
    ''' Order-wide variant: only lines flagged as Gift get exchange notes, and nothing happens
    ''' when there are none.
    ''' </summary>
    Private Sub PrintReturnNote(Printer As String)
        mOrderLines = New SmartList(Of OrderLine)
        For Each ol In mOrder.OrderLines
            If ol.Gift Then mOrderLines.Add(ol)
        Next
        If mOrderLines.Count > 0 Then
            If mSetup Is Nothing Then mSetup = New Setup
            If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
            If mSetup.LocalLogo IsNot Nothing Then mImage = mSetup.LocalLogo Else mImage = mSetup.Logo
            If (String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer) AndAlso OposPrinter.IsActive Then
                ' Every OPOS call reads the current line through mCurrentLine, so the index is
                ' advanced by hand here rather than by the page handler.
                mCurrentLine = 0
                While mCurrentLine <= mOrderLines.Count - 1
                    For i = 1 To Convert.ToInt32(Decimal.Ceiling(mOrderLines(mCurrentLine).Count))
                        ReturnNote_OPOS(OposPrinter.Printer)
                    Next
                    mCurrentLine += 1
                End While
            Else
                mPrintDocument = New Printing.PrintDocument
                mPrintDocument.PrintController = New System.Drawing.Printing.StandardPrintController
                mPrintDocument.DocumentName = "Byttelapp"
                mPrintDocument.PrinterSettings.PrinterName = Printer
                ' An invalid printer name is cleared so the document goes to the default
                ' printer instead of throwing as the public overload does.
                If mPrintDocument.PrinterSettings.IsValid = False Then mPrintDocument.PrinterSettings.PrinterName = Nothing
                AddHandler mPrintDocument.PrintPage, AddressOf ReturnNote_PrintPage
                mPrintDocument.Print()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one exchange note per call, top to bottom, with currentHeight as the running y
    ''' position. Store header, title, order info, the article, optional configured text and the
    ''' barcode follow in that order. At the end it moves the page cursor and sets HasMorePages
    ''' while notes remain.
    ''' </summary>
    Private Sub ReturnNote_PrintPage(sender As Object, e As PrintPageEventArgs)
        If mCulture Is Nothing Then mCulture = Globalization.CultureInfo.GetCultureInfo(1044)
        Dim fontArialCodeb10 As New Font("Arial", 10, FontStyle.Regular)
        Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat With {.Alignment = StringAlignment.Far, .FormatFlags = CType(0, StringFormatFlags)}
        Dim fontArialCodeb12 As New Font("Arial", 12, FontStyle.Bold)
        Dim fontArialCodeb8 As New Font("Arial", 8, FontStyle.Regular)
        Dim currentHeight As Integer = 0
        Dim currentPos As Integer = 0
        ' The page width is taken from the visible clip, so every centred rectangle spans the
        ' printable width.
        Dim pageRight As Integer = CInt(e.Graphics.VisibleClipBounds.Width)
        Dim logoHeight As Integer = 80
        If mImage IsNot Nothing Then
            ' The logo is scaled to 80 high. If that would exceed 280 wide, it is set to 260
            ' wide with the height kept in proportion. A 400x100 image gives 320, which
            ' becomes 260x65; with pageRight 280 it is drawn at x = 140 - 130 = 10.
            Dim logoWidth As Integer = CInt((logoHeight * mImage.Width) / mImage.Height)
            If logoWidth > 280 Then
                logoWidth = 260
                logoHeight = CInt((logoWidth * mImage.Height) / mImage.Width)
            End If
            Dim imgPos As Integer = CInt(((pageRight - currentPos) / 2) - (logoWidth / 2) + currentPos)
            e.Graphics.DrawImage(mImage, New RectangleF(imgPos, currentHeight, logoWidth, logoHeight))
            currentHeight += logoHeight
        End If
        e.Graphics.DrawString(mSetup.Name, fontArialCodeb10, Brushes.Black, New RectangleF(currentPos, currentHeight, pageRight, fontArialCodeb10.Height), sfCenter)
        currentHeight += fontArialCodeb10.Height
        If mSetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(mSetup.Name2, fontArialCodeb10, Brushes.Black, New RectangleF(currentPos, currentHeight, pageRight, fontArialCodeb10.Height), sfCenter)
            currentHeight += fontArialCodeb10.Height
        End If
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontArialCodeb10, Brushes.Black, New RectangleF(currentPos, currentHeight, pageRight, fontArialCodeb10.Height), sfCenter)
        currentHeight += fontArialCodeb10.Height
        ' Phone and fax are joined on one line when both exist, and the line is skipped when
        ' both are empty.
        Dim contact As String = String.Empty
        If mSetup.Telephone <> String.Empty Then
            contact = LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If contact <> String.Empty Then
                contact += " " & LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                contact = LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If contact <> String.Empty Then
            e.Graphics.DrawString(contact, fontArialCodeb10, Brushes.Black, New RectangleF(currentPos, currentHeight, pageRight, fontArialCodeb10.Height), sfCenter)
            currentHeight += fontArialCodeb10.Height
        End If
        e.Graphics.DrawString(LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, fontArialCodeb10, Brushes.Black, New RectangleF(currentPos, currentHeight, pageRight, fontArialCodeb10.Height), sfCenter)
        currentHeight += fontArialCodeb10.Height
        currentHeight += 5
        e.Graphics.DrawString(LocalizedPrintingStrings.ResourceManager.GetString("ReturnNote", mCulture), fontArialCodeb12, Brushes.Black, New RectangleF(currentPos, currentHeight, pageRight, fontArialCodeb12.Height), sfCenter)
        currentHeight += fontArialCodeb12.Height
        currentHeight += 5
        e.Graphics.DrawLine(Pens.Black, currentPos, currentHeight, pageRight, currentHeight)
        currentHeight += 1
        e.Graphics.DrawString(LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture), fontArialCodeb10, Brushes.Black, 0, currentHeight)
        ' The order number sits in a right-aligned box from x 150, 130 wide, on the same row
        ' as the date, which is drawn at x 0.
        e.Graphics.DrawString(LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & CStr(mOrderLines(mCurrentLine).Order.ID), fontArialCodeb10, Brushes.Black, New RectangleF(150, currentHeight, 130, fontArialCodeb10.Height), sfRight)
        currentHeight += fontArialCodeb10.Height
        e.Graphics.DrawString(LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Customer.Name, fontArialCodeb10, Brushes.Black, 0, currentHeight)
        currentHeight += fontArialCodeb10.Height
        e.Graphics.DrawString(LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Employee.Name, fontArialCodeb10, Brushes.Black, 0, currentHeight)
        currentHeight += fontArialCodeb10.Height
        e.Graphics.DrawLine(Pens.Black, currentPos, currentHeight, pageRight, currentHeight)
        currentHeight += 1
        e.Graphics.DrawString(mOrderLines(mCurrentLine).ArticleNo, fontArialCodeb10, Brushes.Black, 0, currentHeight)
        currentHeight += fontArialCodeb10.Height
        e.Graphics.DrawString(mOrderLines(mCurrentLine).Description, fontArialCodeb10, Brushes.Black, 0, currentHeight)
        currentHeight += fontArialCodeb10.Height
        If Not String.IsNullOrWhiteSpace(mOrderLines(mCurrentLine).Info) Then
            ' Info text is measured with a width limit of pageRight - 20 so it wraps, and the
            ' y position advances by the measured height.
            Dim sz = e.Graphics.MeasureString(mOrderLines(mCurrentLine).Info, fontArialCodeb8, pageRight - 20)
            e.Graphics.DrawString(mOrderLines(mCurrentLine).Info, fontArialCodeb8, Brushes.Black, New RectangleF(New PointF(10, currentHeight), sz))
            currentHeight = CInt(currentHeight + sz.Height)
        End If
        currentHeight += 10

        If mSetupPrinting.ReturnNoteText <> String.Empty Then
            e.Graphics.DrawLine(Pens.Black, currentPos, currentHeight, pageRight, currentHeight)
            currentHeight += 4
            ' Field and date codes in the configured text are filled from the order, using its
            ' InvoiceDate or the current time when that is null.
            Dim s As String = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReturnNoteText, mOrderLines(mCurrentLine).Order, If(mOrderLines(mCurrentLine).Order.InvoiceDate, Now))
            Dim sz = e.Graphics.MeasureString(s, fontArialCodeb10, pageRight - 20)
            e.Graphics.DrawString(s, fontArialCodeb10, Brushes.Black, New RectangleF(New PointF(10, currentHeight), sz))
            currentHeight = CInt(currentHeight + (sz.Height + 4))
            e.Graphics.DrawLine(Pens.Black, currentPos, currentHeight, pageRight, currentHeight)
            currentHeight += 10
        End If
        Dim barcodeData As String
        ' The article-and-price type builds "%R0", a two-digit length, the code, then the unit
        ' amount times 167 rounded half away from zero. The code is the first size/colour EAN,
        ' else the article's first EAN, else the article number. For code "12345" with amount
        ' 200 and count 2 this gives "%R0" & "05" & "12345" & "16700". Other types encode "%R"
        ' and the line ID.
        Select Case mSetupPrinting.ReturnNoteType
            Case ReturnNoteTypeEnum.WithArticleNoAndPrice
                If mOrderLines(mCurrentLine).SizeColor.ID > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos.Count > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos(0).Eannr <> String.Empty Then
                    barcodeData = "%R0" & mOrderLines(mCurrentLine).SizeColor.EanNos(0).Eannr.Length.ToString("00") & mOrderLines(mCurrentLine).SizeColor.EanNos(0).Eannr & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
                ElseIf mOrderLines(mCurrentLine).Article.FirstEanNo <> String.Empty Then
                    barcodeData = "%R0" & mOrderLines(mCurrentLine).Article.FirstEanNo.Length.ToString("00") & mOrderLines(mCurrentLine).Article.FirstEanNo & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
                Else
                    barcodeData = "%R0" & mOrderLines(mCurrentLine).ArticleNo.Length.ToString("00") & mOrderLines(mCurrentLine).ArticleNo & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
                End If
            Case Else
                barcodeData = "%R" & mOrderLines(mCurrentLine).ID
        End Select
        ' For custom resolutions that are not a multiple of 100 dpi, the barcode is rendered
        ' at an integer module scale of DpiX/100 (203 dpi gives 2) and stamped with the device
        ' dpi. Otherwise a scale-1 bitmap is drawn at x 5.
        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
            Dim scale As Integer = CInt(e.Graphics.DpiX / 100)
            Dim highresBarcode = Code128.GetCode128(barcodeData, 30, scale, False, False)
            highresBarcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
            e.Graphics.DrawImage(highresBarcode, New PointF(100 / e.Graphics.DpiX * 5 * scale, currentHeight))
        Else
            e.Graphics.DrawImage(Code128.GetCode128(barcodeData, 30, 1, False, False), 5, currentHeight)
        End If
        currentHeight += 25
        e.Graphics.DrawString("ID: " & mOrderLines(mCurrentLine).ID, fontArialCodeb10, Brushes.Black, 0, currentHeight)
        ' Each line produces Ceiling(Count) pages. For count 3, mCurrentPos goes 0, 1, 2
        ' before moving to the next line. HasMorePages stays false after the last unit of the
        ' last line, which ends the job.
        If mCurrentPos < Decimal.Ceiling(mOrderLines(mCurrentLine).Count) - 1 Then
            mCurrentPos += 1
            e.HasMorePages = True
        ElseIf mCurrentLine < mOrderLines.Count - 1 Then
            mCurrentLine += 1
            mCurrentPos = 0
            e.HasMorePages = True
        End If
    End Sub
    ''' <summary>
    ''' Builds the note as one text block with OposPrinter control codes and prints it, then the
    ''' barcode, then a feed and cut. Header lines other than the contact line and the top logo
    ''' are not included here, unlike the page version.
    ''' </summary>
    Private Sub ReturnNote_OPOS(p As PosPrinter)
        If mCulture Is Nothing Then mCulture = Globalization.CultureInfo.GetCultureInfo(1044)
        ' The receipt's characters per line set the width of every dashed separator.
        Dim rl As Integer = p.RecLineChars
        Dim sb As New Text.StringBuilder
        sb.Append(OposPrinter.PrintTopLogo)
        Dim contact As String = String.Empty
        If mSetup.Telephone <> String.Empty Then
            contact = LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If contact <> String.Empty Then
                contact += " " & LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            Else
                contact = LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
            End If
        End If
        If contact <> String.Empty Then
            sb.AppendLine(OposPrinter.AlignC & contact)
        End If
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & LocalizedPrintingStrings.ResourceManager.GetString("ReturnNote", mCulture))
        sb.AppendLine(OposPrinter.Reset & StrDup(rl, "-"c))
        ' Date and order number share one line: the right-align code comes after the date, and
        ' Reset clears the alignment before the next line.
        sb.Append(LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture))
        sb.AppendLine(OposPrinter.AlignR & LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & CStr(mOrderLines(mCurrentLine).Order.ID))
        sb.Append(OposPrinter.Reset)
        sb.AppendLine(LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Customer.Name)
        sb.AppendLine(LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Employee.Name)
        sb.AppendLine(StrDup(rl, "-"c))
        sb.AppendLine(mOrderLines(mCurrentLine).ArticleNo)
        sb.AppendLine(mOrderLines(mCurrentLine).Description)
        If Not String.IsNullOrWhiteSpace(mOrderLines(mCurrentLine).Info) Then
            sb.AppendLine(mOrderLines(mCurrentLine).Info)
        End If
        If mSetupPrinting.ReturnNoteText <> String.Empty Then
            sb.AppendLine(StrDup(rl, "-"c))
            Dim s As String = PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReturnNoteText, mOrderLines(mCurrentLine).Order, If(mOrderLines(mCurrentLine).Order.InvoiceDate, Now))
            sb.AppendLine(OposPrinter.AlignC & s)
            sb.AppendLine(StrDup(rl, "-"c))
        Else
            ' Without configured text, a blank line keeps space between the article and the
            ' barcode.
            sb.AppendLine()
        End If
        Dim barcodeData As String
        ' Same barcode payload rules as the page version, so both outputs encode identical
        ' data for the same line.
        Select Case mSetupPrinting.ReturnNoteType
            Case ReturnNoteTypeEnum.WithArticleNoAndPrice
                If mOrderLines(mCurrentLine).SizeColor.ID > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos.Count > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos(0).Eannr <> String.Empty Then
                    barcodeData = "%R0" & mOrderLines(mCurrentLine).SizeColor.EanNos(0).Eannr.Length.ToString("00") & mOrderLines(mCurrentLine).SizeColor.EanNos(0).Eannr & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
                ElseIf mOrderLines(mCurrentLine).Article.FirstEanNo <> String.Empty Then
                    barcodeData = "%R0" & mOrderLines(mCurrentLine).Article.FirstEanNo.Length.ToString("00") & mOrderLines(mCurrentLine).Article.FirstEanNo & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
                Else
                    barcodeData = "%R0" & mOrderLines(mCurrentLine).ArticleNo.Length.ToString("00") & mOrderLines(mCurrentLine).ArticleNo & Decimal.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
                End If
            Case Else
                barcodeData = "%R" & mOrderLines(mCurrentLine).ID
        End Select
        ' The text is sent before the barcode so the barcode prints under it.
        If p.CapRecBarCode Then
            p.PrintNormal(PrinterStation.Receipt, sb.ToString)
            Try
                ' Bar height and width are both twice the receipt line height, centred, with
                ' the data shown below.
                p.PrintBarCode(PrinterStation.Receipt, barcodeData, BarCodeSymbology.Code128, p.RecLineHeight * 2, p.RecLineHeight * 2, PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
            Catch ex As Exception
                ' If the normal barcode fails, it is retried rotated left 90 degrees when the
                ' printer lists that rotation; otherwise, or if the retry fails, the data is
                ' printed as plain text. Rotation is always reset afterwards so later output
                ' prints upright.
                Try
                    Dim rotationSupported = p.RecBarCodeRotationList
                    If Array.IndexOf(rotationSupported, Rotation.Left90) >= 0 Then
                        p.RotateSpecial = Rotation.Left90
                        p.PrintBarCode(PrinterStation.Receipt, barcodeData, BarCodeSymbology.Code128, p.RecLineHeight * 2, p.RecLineHeight * 2, PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
                    Else
                        p.PrintNormal(PrinterStation.Receipt, vbCrLf & barcodeData & vbCrLf)
                    End If
                Catch exx As Exception
                    p.PrintNormal(PrinterStation.Receipt, vbCrLf & barcodeData & vbCrLf)
                Finally
                    p.RotateSpecial = Rotation.Normal
                End Try
            End Try
            p.PrintNormal(PrinterStation.Receipt, OposPrinter.FeedCut)
        Else
            ' Printers without barcode support get the data as a text line inside the same
            ' block before the feed and cut.
            sb.AppendLine(barcodeData)
            sb.Append(OposPrinter.FeedCut)
            p.PrintNormal(PrinterStation.Receipt, sb.ToString)
        End If
    End Sub
#End Region
End Class
