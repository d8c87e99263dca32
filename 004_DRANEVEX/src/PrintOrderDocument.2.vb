' Turns one configured order document for the current order into output: an on-screen preview,
' printed copies, order labels, an e-mail with a PDF and an optional XML attachment, or an SMS
' with optional status link. Print reads the order, setup, status window and print document
' already held by the class. It fills the sorted lines, the document, delivery info and signature
' fields before any page is rendered. It then wires the PrintPage and BeginPrint handlers for the
' chosen layout on each call. When a signature was captured and an archive folder is configured,
' the rendered pages are also saved as a PDF next to the raw signature bytes. The small string
' helpers at the end join or prefix text fragments.
Imports Customers
Imports C1.C1Excel
Imports C1.C1Pdf
Imports System.Drawing
Imports System.ComponentModel
Imports System.Convert
Imports System.Drawing.Printing
Imports System.Math
Imports System.IO
Imports System.Xml
Imports PELLANOR
Imports PELLANOR.BarCode
Imports JSWC

Partial Public Class PrintOrderDocument

#Region " Private data "

#End Region
    ''' <summary>
    ''' Skriv ut dokument
    ''' </summary>
    ''' <param name="OrderDocument">dokumentet som skal skrives ut</param>
    ''' <param name="printPreview">Forhåndsvis vs. skriv ut</param>
    ''' <exception cref="System.ComponentModel.WarningException">Ugyldig skriver i innstillingene</exception>
    Private Sub Print(ByVal OrderDocument As OrderDocument, ByVal printPreview As Boolean)
        ' Documents whose rule does not match the order are skipped silently, with no output of
        ' any kind.
        If Not CheckRule(OrderDocument, mOrder) Then Exit Sub

        If OrderDocument.Printer = OrderDocumentPrinter.NoPrint Then Exit Sub

        ' Delivery info is loaded only for documents that specify quantities, and only the first
        ' time, so later documents printed by the same instance reuse the same dictionary.
        If OrderDocument.SpecifyQuantities > SpecifyQuantitiesEnum.DoNotSpecify AndAlso mDeliveryInfo Is Nothing Then
            mDeliveryInfo = New Dictionary(Of Integer, DeliveryInfo)
            For Each Info In DeliveryInfo.GetDeliveryInfo(mOrder.ID)
                If Info.GetOrderLineId > 0 Then mDeliveryInfo.Add(Info.GetOrderLineId, Info)
            Next
        End If

        mOrderDocument = OrderDocument
        ' A leading "-" on LineSortField means descending on the field named after it, and a group
        ' field always becomes the first, ascending key. Example: GroupField "Supplier" and
        ' LineSortField "-Count" sort by Supplier ascending, then Count descending. With neither
        ' set, GetSortedList gets Nothing.
        If String.IsNullOrEmpty(mOrderDocument.LineSortField) Then
            If String.IsNullOrWhiteSpace(mOrderDocument.GroupField) Then
                mOrderLines = mOrder.OrderLines.GetSortedList(Nothing)
            Else
                mOrderLines = mOrder.OrderLines.GetSortedList(New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.GroupField, ComponentModel.ListSortDirection.Ascending))
            End If
        Else
            If String.IsNullOrWhiteSpace(mOrderDocument.GroupField) Then
                If mOrderDocument.LineSortField.StartsWith("-") Then
                    mOrderLines = mOrder.OrderLines.GetSortedList(New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.LineSortField.Substring(1), ComponentModel.ListSortDirection.Descending))
                Else
                    mOrderLines = mOrder.OrderLines.GetSortedList(New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.LineSortField, ComponentModel.ListSortDirection.Ascending))
                End If
            Else
                If mOrderDocument.LineSortField.StartsWith("-") Then
                    mOrderLines = mOrder.OrderLines.GetSortedList(
                        New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.GroupField, ComponentModel.ListSortDirection.Ascending),
                        New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.LineSortField.Substring(1), ComponentModel.ListSortDirection.Descending))
                Else
                    mOrderLines = mOrder.OrderLines.GetSortedList(
                        New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.GroupField, ComponentModel.ListSortDirection.Ascending),
                        New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.LineSortField, ComponentModel.ListSortDirection.Ascending))
                End If
            End If
        End If

        ' The signature is asked for only on real output, including e-mail and SMS; the status
        ' window is hidden while the handler runs and shown again afterwards.
        If OrderDocument.Signature AndAlso Not printPreview Then
            mStatus.Hide()
            Dim e As New AskSignatureEventArgs
            RaiseEvent GetSignature(Me, e)
            mSignature = e.Signature
            mSignatureData = e.SignatureData
            mStatus.Show()
        End If
        Select Case OrderDocument.Printer
            Case OrderDocumentPrinter.CashPrinter
                ' The direct OPOS receipt path is taken only for real printing in receipt format
                ' with no e-mail, SMS or labels; Bong_OPOS then does all the output and Print
                ' returns before fonts, printer checks and handlers are set up.
                If Not printPreview AndAlso OposPrinter.IsActive AndAlso Not OrderDocument.A5Size AndAlso Not OrderDocument.SendAsEmail AndAlso Not OrderDocument.SendAsSMS AndAlso OrderDocument.LabelCount = 0 Then
                    Bong_OPOS(OposPrinter.Printer)
                    Exit Sub
                End If
                ' Otherwise the cash printer is used as an ordinary Windows printer by name.
                mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
            Case OrderDocumentPrinter.PickingListPrinter
                mPrintDocument.PrinterSettings.PrinterName = mSetup.PickingListPrinter
            Case OrderDocumentPrinter.Printer
                mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            Case OrderDocumentPrinter.ExtraPrinter1
                mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter1
            Case OrderDocumentPrinter.ExtraPrinter2
                mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter2
            Case OrderDocumentPrinter.ExtraPrinter3
                mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter3
            Case OrderDocumentPrinter.LabelPrinter
                mPrintDocument.PrinterSettings.PrinterName = mSetup.LabelPrinter
            Case OrderDocumentPrinter.ExtraPrinter4
                mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter4
            Case OrderDocumentPrinter.ExtraPrinter5
                mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter5
            Case OrderDocumentPrinter.ExtraPrinter6
                mPrintDocument.PrinterSettings.PrinterName = mSetup.ExtraPrinter6
        End Select
        SetUpFonts()
        ' Sizes 4 to 19 other than 10 get a custom font; GetFont is given Calibri at size + 1 and
        ' Arial at the plain size. Example: LineFontSize 8 passes Calibri 9 and Arial 8. A size of
        ' 10, 3 or less, or 20 or more keeps StdFont.
        If OrderDocument.LineFontSize <> 10 AndAlso OrderDocument.LineFontSize > 3 AndAlso OrderDocument.LineFontSize < 20 Then
            LneFont = GetFont("Calibri", OrderDocument.LineFontSize + 1, Drawing.FontStyle.Regular, "Arial", OrderDocument.LineFontSize)
        Else
            LneFont = StdFont
        End If
        ItlFont = New Font(LneFont, Drawing.FontStyle.Italic)
        ' InfoFont is 80% of the line font in the same family, e.g. 11 pt lines give 8.8 pt info
        ' text.
        InfoFont = New Font(LneFont.FontFamily, CSng(LneFont.SizeInPoints * 0.8))
        ' An empty configured name is turned into Nothing so PrinterSettings falls back to the
        ' default Windows printer.
        If mPrintDocument.PrinterSettings.PrinterName = String.Empty Then mPrintDocument.PrinterSettings.PrinterName = Nothing

        ' A name that does not match an installed printer makes IsValid false, and the caller gets
        ' a WarningException.
        If Not mPrintDocument.PrinterSettings.IsValid Then
            Throw New WarningException("Ugyldig skriver")
        End If

        ' All possible handlers are removed first because mPrintDocument is reused; without this,
        ' handlers from earlier calls would pile up and each page would be drawn more than once.
        RemoveHandler mPrintDocument.PrintPage, AddressOf A4_PrintPage
        RemoveHandler mPrintDocument.PrintPage, AddressOf A5_PrintPage
        RemoveHandler mPrintDocument.PrintPage, AddressOf PrintDocument_PrintPage
        RemoveHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
        RemoveHandler mPrintDocument.BeginPrint, AddressOf mPrintDocument_MakeFontsAndBrushes
        ' Resets any PreviewPrintController left by an earlier e-mail or archive run;
        ' StandardPrintController prints without the progress dialog.
        mPrintDocument.PrintController = New Drawing.Printing.StandardPrintController
        mPrintDocument.OriginAtMargins = False
        If OrderDocument.A5Size Then
            AddHandler mPrintDocument.PrintPage, AddressOf A5_PrintPage
        Else
            ' PrintableArea is in hundredths of an inch, so a width under 500 (5 inches) is
            ' treated as a receipt roll and uses the receipt layout.
            If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
                AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
            Else
                ' Margins are left, right, top and bottom in hundredths of an inch (0.4, 0.4, 0.3,
                ' 0.3 inch); OriginAtMargins makes page coordinates start at the margin corner.
                mPrintDocument.DefaultPageSettings.Margins = New Drawing.Printing.Margins(40, 40, 30, 30)
                mPrintDocument.OriginAtMargins = True
                AddHandler mPrintDocument.PrintPage, AddressOf A4_PrintPage
            End If
        End If
        ' A linked print template adds a second PrintPage handler that runs after the layout
        ' handler on each page, plus a BeginPrint handler.
        If OrderDocument.PrintDocument.ID > 0 Then
            AddHandler mPrintDocument.PrintPage, AddressOf PrintDocument_PrintPage
            AddHandler mPrintDocument.BeginPrint, AddressOf mPrintDocument_MakeFontsAndBrushes
        End If
        ' The preview opens at full working-area height and 900 wide, then is resized to the
        ' preview control's preferred width plus 60 once the document is attached.
        If printPreview Then
            Using PrintPreviewDialog1 As New PrintPreviewDialog()
                PrintPreviewDialog1.StartPosition = FormStartPosition.CenterScreen
                PrintPreviewDialog1.Height = My.Computer.Screen.WorkingArea.Height
                PrintPreviewDialog1.Width = 900
                PrintPreviewDialog1.Name = "Ordremal preview"
                PrintPreviewDialog1.PrintPreviewControl.Zoom = 1
                PrintPreviewDialog1.PrintPreviewControl.AutoZoom = True
                PrintPreviewDialog1.Document = mPrintDocument
                PrintPreviewDialog1.Width = PrintPreviewDialog1.PrintPreviewControl.PreferredSize.Width + 60
                mStatus.Hide()
                PrintPreviewDialog1.ShowDialog()
                mStatus.Show()
            End Using
        Else
            ' For e-mail, PreviewPrintController renders the pages into images in memory instead
            ' of sending them to a printer. Each image is then drawn over a full page of a PDF
            ' that uses the same paper kind and orientation.
            If OrderDocument.SendAsEmail Then
                mStatus.DisplayText(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_Print_GererateEmailDocument, OrderDocument.Name))
                Dim printController As New Drawing.Printing.PreviewPrintController
                mPrintDocument.PrintController = printController
                mPrintDocument.Print()
                ' GetTempFileName creates an empty temp file whose path is reused for the PDF and
                ' deleted after sending.
                Dim pdfFileName As String = System.IO.Path.GetTempFileName()
                Dim pageInfo As Printing.PreviewPageInfo() = printController.GetPreviewPageInfo
                If pageInfo.Length > 0 Then
                    Dim Document As New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                    Document.FontType = FontTypeEnum.Truetype
                    Document.DrawImage(pageInfo(0).Image, Document.PageRectangle)
                    For t As Integer = 1 To pageInfo.Length - 1
                        Document.NewPage()
                        Document.DrawImage(pageInfo(t).Image, Document.PageRectangle)
                    Next
                    Document.Save(pdfFileName)
                    ' With a captured signature and an archive folder set, a second copy of the
                    ' PDF is saved as template_document_orderID.pdf, with invalid file-name
                    ' characters replaced by spaces. If that name exists, _2, _3 and so on are
                    ' tried. Example: "Service_Receipt_1234.pdf" taken gives
                    ' "Service_Receipt_1234_2.pdf".
                    If Not mSignature Is Nothing Then
                        If mSetupPrinting Is Nothing Then
                            mSetupPrinting = New SetupPrinting
                        End If
                        If Not String.IsNullOrEmpty(mSetupPrinting.SignaturePdfPath) Then
                            Dim pdfFileNameFixed As String = mOrder.OrderTemplate.Name & "_" & mOrderDocument.Name & "_" & CStr(mOrder.ID) & ".pdf"
                            For Each c As Char In System.IO.Path.GetInvalidFileNameChars
                                pdfFileNameFixed = pdfFileNameFixed.Replace(c, " ")
                            Next
                            pdfFileNameFixed = System.IO.Path.Combine(mSetupPrinting.SignaturePdfPath, pdfFileNameFixed)
                            If System.IO.File.Exists(pdfFileNameFixed) Then
                                Dim basePath As String = System.IO.Path.ChangeExtension(pdfFileNameFixed, Nothing)
                                Dim c As Integer = 2
                                pdfFileNameFixed = basePath & "_" & CStr(c) & ".pdf"
                                While System.IO.File.Exists(pdfFileNameFixed)
                                    c += 1
                                    pdfFileNameFixed = basePath & "_" & CStr(c) & ".pdf"
                                End While
                            End If
                            Document.Save(pdfFileNameFixed)
                            If Not mSignatureData Is Nothing Then
                                ' FileMode.Create replaces an existing .bin with the same base
                                ' name as the archived PDF.
                                Dim fs = New FileStream(System.IO.Path.ChangeExtension(pdfFileNameFixed, ".bin"), FileMode.Create)
                                fs.Write(mSignatureData, 0, mSignatureData.Length)
                                fs.Close()
                            End If
                        End If
                    End If
                End If
                ' FileName is the attachment name the recipient sees, while PathName points to the
                ' temp file holding the content.
                Dim filenames(0) As PELLANOR.SimpleMapi.FileInfo
                filenames(0).FileName = OrderDocument.Name & "_" & CStr(mOrder.ID) & ".pdf"
                filenames(0).PathName = pdfFileName
                If OrderDocument.AttachXML Then
                    'Generer Xml
                    Dim xmlFileName As String = System.IO.Path.GetTempFileName()
                    ' A Nothing encoding makes XmlTextWriter write UTF-8; the tree is
                    ' SalesOrders/Order with Customer, header fields, optional Delivery and an
                    ' OrderLines list in the same order as the printed lines.
                    Dim xtw As New XmlTextWriter(xmlFileName, Nothing)
                    xtw.WriteStartDocument()
                    xtw.WriteComment("GaldeRel Xml")

                    'Ordrehode
                    xtw.WriteStartElement("SalesOrders")
                    xtw.WriteStartElement("Order")
                    xtw.WriteStartElement("Customer")
                    xtw.WriteElementString("CustomerNo", CStr(mOrder.Customer.CustomerNo))
                    xtw.WriteElementString("Name", mOrder.Customer.Name)
                    xtw.WriteElementString("MailingAddress", mOrder.Customer.MailingAddress)
                    xtw.WriteElementString("MailingAddress2", mOrder.Customer.MailingAddress2)
                    xtw.WriteElementString("MailingZip", mOrder.Customer.MailingZip)
                    xtw.WriteElementString("MailingCity", mOrder.Customer.MailingCity)
                    xtw.WriteElementString("CompanyNo", mOrder.Customer.CompanyNo)
                    xtw.WriteElementString("Telephone", mOrder.Customer.Telephone)
                    xtw.WriteElementString("Telefax", mOrder.Customer.Telefax)
                    xtw.WriteElementString("Email", mOrder.Customer.Email)
                    xtw.WriteEndElement() 'Customer
                    xtw.WriteElementString("OrderNo", CStr(mOrder.ID))
                    ' CStr formats dates and numbers with the current culture, so XML values
                    ' follow the machine's regional settings.
                    xtw.WriteElementString("OrderDate", CStr(mOrder.OrderDate))
                    xtw.WriteElementString("OurRef", mOrder.Employee.Name)
                    xtw.WriteElementString("YourRef", mOrder.YourRef)
                    xtw.WriteElementString("Reference", mOrder.Reference)
                    If mOrder.DeliveryDate IsNot Nothing Then xtw.WriteElementString("DeliveryDate", CStr(mOrder.DeliveryDate.Value))
                    If mOrder.ShippingMethod.ID > 0 Then xtw.WriteElementString("ShippingMethod", mOrder.ShippingMethod.Name)
                    If Not String.IsNullOrWhiteSpace(mOrder.DeliveryName) Then
                        xtw.WriteStartElement("Delivery")
                        xtw.WriteElementString("Name", mOrder.DeliveryName)
                        xtw.WriteElementString("Address1", mOrder.DeliveryAddress1)
                        xtw.WriteElementString("Address2", mOrder.DeliveryAddress2)
                        xtw.WriteElementString("Zip", mOrder.DeliveryZip)
                        xtw.WriteElementString("City", mOrder.DeliveryCity)
                        xtw.WriteElementString("Telephone", mOrder.DeliveryPhone)
                        xtw.WriteEndElement() 'Delivery
                    End If
                    If Not String.IsNullOrWhiteSpace(mOrder.Info) Then xtw.WriteElementString("Info", mOrder.Info)

                    'Ordrelinjer
                    xtw.WriteStartElement("OrderLines")
                    For Each Line In mOrderLines
                        xtw.WriteStartElement("OrderLine")
                        ' For size/colour variants, the variant's own EAN and supplier article
                        ' number are used when present; otherwise the article's first EAN and
                        ' supplier number. Plain articles always use the article values.
                        If Line.SizeColor.ID > 0 Then
                            If Line.SizeColor.EanNoString <> String.Empty Then
                                xtw.WriteElementString("EanCode", Line.SizeColor.EanNoString)
                            Else
                                xtw.WriteElementString("EanCode", Line.Article.FirstEanNo)
                            End If
                            xtw.WriteElementString("SizeColor", Line.SizeColor.ToString)
                            If String.IsNullOrWhiteSpace(Line.SizeColor.SupplierArtNo) Then
                                xtw.WriteElementString("SupplierArtNo", Line.Article.SupplierArticleNo)
                            Else
                                xtw.WriteElementString("SupplierArtNo", Line.SizeColor.SupplierArtNo)
                            End If
                            If Not String.IsNullOrWhiteSpace(Line.SizeColor.SizeInfo) Then xtw.WriteElementString("SizeInfo", Line.SizeColor.SizeInfo)
                            If Line.SizeColor.Color.ID > 0 Then
                                xtw.WriteElementString("Color", Line.SizeColor.Color.Name)
                                If Not String.IsNullOrWhiteSpace(Line.SizeColor.Color.Code) Then xtw.WriteElementString("ColorCode", Line.SizeColor.Color.Code)
                            End If
                            If Line.SizeColor.Size.ID > 0 Then
                                xtw.WriteElementString("Size", Line.SizeColor.Size.Name)
                                If Not String.IsNullOrWhiteSpace(Line.SizeColor.Size.Code) Then xtw.WriteElementString("SizeCode", Line.SizeColor.Size.Code)
                            End If
                        Else
                            xtw.WriteElementString("EanCode", Line.Article.FirstEanNo)
                            xtw.WriteElementString("SupplierArtNo", Line.Article.SupplierArticleNo)
                        End If
                        If Not String.IsNullOrWhiteSpace(Line.Article.NobbNo) Then xtw.WriteElementString("NobbNo", Line.Article.NobbNo)
                        If Not String.IsNullOrWhiteSpace(Line.Article.ProducerArticleNo) Then xtw.WriteElementString("ProducerArticleNo", Line.Article.ProducerArticleNo)
                        xtw.WriteElementString("Description", Line.Description)
                        xtw.WriteElementString("ArticleNo", Line.ArticleNo)
                        xtw.WriteElementString("Count", CStr(Line.Count))
                        xtw.WriteElementString("Price", CStr(Line.Price))
                        xtw.WriteElementString("NetPrice", CStr(Line.NetPrice))
                        xtw.WriteElementString("Discount", CStr(Line.Discount))
                        xtw.WriteElementString("Info", Line.Info)
                        xtw.WriteEndElement() 'OrderLine
                    Next
                    xtw.WriteEndElement() 'OrderLines

                    xtw.WriteEndElement() 'Order
                    xtw.WriteEndElement() 'SalesOrders

                    xtw.WriteEndDocument()
                    xtw.Close()

                    ' ReDim Preserve grows the attachment array to two entries; the XML name adds
                    ' both setup name parts joined by DivideByUnderscore.
                    ReDim Preserve filenames(1)
                    filenames(1).FileName = OrderDocument.Name & "_" & DivideByUnderscore(mSetup.Name, mSetup.Name2) & "_" & CStr(mOrder.ID) & ".xml"
                    filenames(1).PathName = xmlFileName
                End If
                ' The status window is closed while the mail is handed over and a fresh one is
                ' created afterwards.
                mStatus.Unload()
                If Not PELLANOR.SimpleMapi.SendMail(mOrder.Customer.Email, String.Empty, OrderDocument.Name & " " & CStr(mOrder.ID), ReplaceFieldCodes(OrderDocument.DocumentText2), filenames) Then
                    ' Only a cancel by the user, reported with this exact error text, is silent;
                    ' every other send failure is shown in a message box.
                    If PELLANOR.SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(PELLANOR.SimpleMapi.Error)
                End If
                mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, mOrder.ID))

                System.IO.File.Delete(pdfFileName)
            ElseIf OrderDocument.SendAsSMS Then
                mStatus.Unload()
                Dim myEventArgs As SendSMSEventArgs
                ' With StatusQR the message gets a status link whose code is the licence number,
                ' server/database name and order ID joined by tabs, encrypted and URL-encoded;
                ' blank DocumentText leaves only the link line.
                If mOrderDocument.StatusQR Then
                    If String.IsNullOrWhiteSpace(OrderDocument.DocumentText) Then
                        myEventArgs = New SendSMSEventArgs(Nothing, "Se status for ordren her: " & "http://orderstatus.example/OrderStatus.aspx?code=" & Web.HttpUtility.UrlEncode(PELLANOR.Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName & vbTab & CStr(mOrder.ID), "STATUS_ENCRYPTION_KEY")))
                    Else
                        myEventArgs = New SendSMSEventArgs(Nothing, ReplaceFieldCodes(OrderDocument.DocumentText) & vbCrLf & vbCrLf & "Se status for ordren her: " & "http://orderstatus.example/OrderStatus.aspx?code=" & Web.HttpUtility.UrlEncode(PELLANOR.Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & PELLANOR.Database.GetServerAndDbName & vbTab & CStr(mOrder.ID), "STATUS_ENCRYPTION_KEY")))
                    End If
                Else
                    myEventArgs = New SendSMSEventArgs(Nothing, ReplaceFieldCodes(OrderDocument.DocumentText))
                End If
                ' The first valid mobile number wins: delivery phone, then customer telephone,
                ' then customer phone. If none is valid the event is still raised with an empty
                ' number list.
                If SMS.MobileNo.IsValid(mOrder.DeliveryPhone) Then
                    myEventArgs.Numbers.Add(mOrder.DeliveryPhone)
                ElseIf SMS.MobileNo.IsValid(mOrder.Customer.Telephone) Then
                    myEventArgs.Numbers.Add(mOrder.Customer.Telephone)
                ElseIf SMS.MobileNo.IsValid(mOrder.Customer.Phone) Then
                    myEventArgs.Numbers.Add(mOrder.Customer.Phone)
                End If
                RaiseEvent SendSMS(Me, myEventArgs)
                mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, mOrder.ID))
            ElseIf OrderDocument.LabelCount <> 0 Then
                ' A positive LabelCount is used as is. A negative one asks the user, offering the
                ' configured value as the default and converting the answer with CInt.
                Dim Copies As Integer = OrderDocument.LabelCount
                If OrderDocument.LabelCount < 0 Then
                    Dim e As New ValueWantedEventArgs(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_Print_NumberOfOrderLabels, OrderDocument.LabelCount, GetType(Integer), String.Empty)
                    mStatus.Unload()
                    PELLANOR.UserInput.RaiseValueWanted(Me, e)
                    Copies = CInt(e.value)
                    mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, mOrder.ID))
                End If
                Dim printArtLabel = New PrintArticleLabel
                ' One order label entry carries the whole copy count; layout ID 0 selects the
                ' built-in order barcode layout, and labels go to the printer chosen above.
                printArtLabel.ArticleLabels.Add(New ArticleLabel(Nothing, Copies, mOrder))
                Dim LabelLayout As LabelLayout
                If OrderDocument.LabelLayout.ID = 0 Then
                    LabelLayout = PrintArticleLabel.MakeLabelLayout(ArticleLabelType.LabelOrderBarcode) ' Standard order label
                Else
                    LabelLayout = OrderDocument.LabelLayout
                End If
                printArtLabel.PrintLabels(mPrintDocument.PrinterSettings.PrinterName, LabelLayout, False, False, False)
            Else
                ' Copies of zero or less print nothing on paper, but the signature archive below
                ' can still run.
                If OrderDocument.Copies > 0 Then
                    mPrintDocument.PrinterSettings.Copies = CShort(OrderDocument.Copies)
                    'workaround for problem with print drivers that does not support copies > 1 (seen on driver for Citizen CLP-631)
                    If mPrintDocument.PrinterSettings.Copies > 1 AndAlso mPrintDocument.PrinterSettings.Copies > mPrintDocument.PrinterSettings.MaximumCopies Then
                        ' Example: 3 copies on a driver whose MaximumCopies is 1 become three
                        ' separate print jobs of one copy each.
                        Dim Copies As Integer = mPrintDocument.PrinterSettings.Copies
                        mPrintDocument.PrinterSettings.Copies = 1
                        For c As Integer = 1 To Copies
                            mPrintDocument.Print()
                        Next
                    Else
                        mPrintDocument.Print()
                    End If
                End If
                ' After the paper copies, the document is rendered once more in memory only to
                ' build the archived PDF. The PreviewPrintController stays set until the next
                ' Print call resets it.
                If Not mSignature Is Nothing Then
                    If mSetupPrinting Is Nothing Then
                        mSetupPrinting = New SetupPrinting
                    End If
                    If Not String.IsNullOrEmpty(mSetupPrinting.SignaturePdfPath) Then
                        Dim printController As New Drawing.Printing.PreviewPrintController
                        mPrintDocument.PrintController = printController
                        mPrintDocument.Print()
                        Dim pageInfo As Printing.PreviewPageInfo() = printController.GetPreviewPageInfo
                        If pageInfo.Length > 0 Then
                            Dim Document As New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                            Document.FontType = FontTypeEnum.Truetype
                            Document.DrawImage(pageInfo(0).Image, Document.PageRectangle)
                            For t As Integer = 1 To pageInfo.Length - 1
                                Document.NewPage()
                                Document.DrawImage(pageInfo(t).Image, Document.PageRectangle)
                            Next
                            ' Uses the same naming and numbering rules as the e-mail archive copy,
                            ' so both paths fill one shared folder without overwriting PDFs.
                            Dim pdfFileNameFixed As String = mOrder.OrderTemplate.Name & "_" & mOrderDocument.Name & "_" & CStr(mOrder.ID) & ".pdf"
                            For Each c As Char In System.IO.Path.GetInvalidFileNameChars
                                pdfFileNameFixed = pdfFileNameFixed.Replace(c, " ")
                            Next
                            pdfFileNameFixed = System.IO.Path.Combine(mSetupPrinting.SignaturePdfPath, pdfFileNameFixed)
                            If System.IO.File.Exists(pdfFileNameFixed) Then
                                Dim basePath As String = System.IO.Path.ChangeExtension(pdfFileNameFixed, Nothing)
                                Dim c As Integer = 2
                                pdfFileNameFixed = basePath & "_" & CStr(c) & ".pdf"
                                While System.IO.File.Exists(pdfFileNameFixed)
                                    c += 1
                                    pdfFileNameFixed = basePath & "_" & CStr(c) & ".pdf"
                                End While
                            End If
                            Document.Save(pdfFileNameFixed)
                            If Not mSignatureData Is Nothing Then
                                Dim fs = New FileStream(System.IO.Path.ChangeExtension(pdfFileNameFixed, ".bin"), FileMode.Create)
                                fs.Write(mSignatureData, 0, mSignatureData.Length)
                                fs.Close()
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins with "_" only when both values are non-blank after trimming, keeping the untrimmed
    ''' originals; otherwise returns the trimmed parts joined. Example: ("Shop", "Oslo") gives
    ''' "Shop_Oslo", ("Shop", " ") gives "Shop", and two Nothing values give an empty string.
    ''' </summary>
    Private Function DivideByUnderscore(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            Return value1 & "_" & value2
        Else
            Return Trim(value1) & Trim(value2)
        End If
    End Function

    ''' <summary>
    ''' Same rule as DivideByUnderscore with ", " as the separator, e.g. ("Main St 1", "Oslo") gives
    ''' "Main St 1, Oslo".
    ''' </summary>
    Private Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            Return value1 & ", " & value2
        Else
            Return Trim(value1) & Trim(value2)
        End If
    End Function

    ''' <summary>
    ''' Null and empty values are dropped before joining, but whitespace-only values are kept.
    ''' Example: ("-", "A", "", Nothing, "B") gives "A-B", and no usable values give an empty
    ''' string.
    ''' </summary>
    Private Function DivideBy(ByVal Divider As String, ParamArray value() As String) As String
        Dim tmpAry As New List(Of String)
        For Each str As String In value
            If Not String.IsNullOrEmpty(str) Then tmpAry.Add(str)
        Next
        Return Join(tmpAry.ToArray, Divider)
    End Function

    ''' <summary>
    ''' A null or empty value comes back unchanged, so Nothing stays Nothing and no lone prefix is
    ''' produced.
    ''' </summary>
    Private Function Prefix(ByVal Pre As String, ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        Else
            Return Pre & value
        End If
    End Function

End Class
