' Renders an order document for the current order (mOrder) and sends it to one output: an OPOS
' receipt printer, a preview dialog, a PDF e-mail with an optional XML attachment, an SMS, order
' labels or a Windows printer. Print first checks the document's rule and printer setting. It then
' loads delivery info, sorts the order lines into mOrderLines and may ask for a signature before
' it picks the printer and fonts. Next it wires the PrintPage handlers that fit the page size and
' chooses an output branch. The page handlers and ReplaceFieldCodes read class fields, so
' mOrderDocument, mOrderLines, mSignature and the fonts must be set before mPrintDocument.Print
' runs. The small helpers at the end join strings for names and texts.
Imports C1.C1Pdf
Imports PELLANOR
Imports JSWC
Imports PELLANOR.SimpleMapi
Imports JSWC.Printing
Imports PELLANOR.Communication
Imports System.ComponentModel
Imports System.Xml
Imports PELLANOR.Progress
Imports BRBO
Imports PELLANOR.Data
Imports EZPosSDK
Imports BambaraBo
Imports System.Drawing.Printing
Imports System.IO
Imports System.Drawing.Imaging
Imports DRANEVEX.Exceptions

Partial Public Class PrintOrderDocument

    ''' <summary>
    ''' A single PrintDocument is reused for every order document, so each Print call resets its
    ''' controller, origin and event handlers rather than creating a new one.
    ''' </summary>
    Private Property mPrintDocument As PrintDocument

    ''' <summary>Skriver ut ordremalen</summary>
    ''' <param name="OrderDocument">Ordremalen som skal skrives ut</param>
    ''' <param name="printPreview">Printpanel</param>
    ''' <remarks></remarks>
    Private Sub Print(ByVal OrderDocument As OrderDocument, ByVal printPreview As Boolean)
        'Test regler
        If Not CheckRule(OrderDocument, mOrder) Then Exit Sub


        'Denne er satt til ingen utskrift
        If OrderDocument.Printer = OrderDocumentPrinter.NoPrint Then Exit Sub

        ' Delivery info is loaded only once per instance, and only when the document asks for
        ' quantities. It is keyed by order line ID, and entries with a line ID of 0 or less are
        ' skipped. Dictionary.Add throws if two entries share a line ID.
        If OrderDocument.SpecifyQuantities > 0 AndAlso mDeliveryInfo Is Nothing Then
            mDeliveryInfo = New Dictionary(Of Integer, DeliveryInfo)
            For Each info In DeliveryInfo.GetDeliveryInfo(mOrder.ID)
                If info.GetOrderLineId > 0 Then
                    mDeliveryInfo.Add(info.GetOrderLineId, info)
                End If
            Next
        End If

        ' Stored before sorting because the page handlers and field-code replacement read
        ' mOrderDocument rather than the parameter.
        mOrderDocument = OrderDocument
        'OrderLines sorteres ihht. sortingsgrunnlaget som er på ordremalen
        If String.IsNullOrEmpty(mOrderDocument.LineSortField) Then
            ' There are four cases. With no sort field and no group field the lines keep the
            ' default order. A group field alone sorts by group, and a sort field alone sorts by
            ' that field. When both are set, lines are sorted by group first and then by the line
            ' field within each group, all ascending. For example, group Supplier with sort
            ' ArticleNo lists the lines supplier by supplier, each by article number.
            If String.IsNullOrWhiteSpace(mOrderDocument.GroupField) Then
                mOrderLines = mOrder.OrderLines.GetSortedList(Nothing)
            Else
                mOrderLines = mOrder.OrderLines.GetSortedList(New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.GroupField, ListSortDirection.Ascending))
            End If
        Else
            If String.IsNullOrWhiteSpace(mOrderDocument.GroupField) Then
                mOrderLines = mOrder.OrderLines.GetSortedList(New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.LineSortField, ListSortDirection.Ascending))
            Else
                mOrderLines = mOrder.OrderLines.GetSortedList(New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.GroupField, ListSortDirection.Ascending), New SmartList(Of OrderLine).SmartListSortDescriptor(mOrderDocument.LineSortField, ListSortDirection.Ascending))
            End If
        End If

        'Hent signaturen om det ønskes
        If OrderDocument.Signature AndAlso Not printPreview Then
            ' The status window is hidden while the GetSignature handler runs and shown again
            ' afterwards. Whatever the handler leaves in e becomes mSignature and mSignatureData,
            ' which later decide whether a signature PDF is saved. No signature is asked for in
            ' preview.
            mStatus.Hide()
            Dim e As New AskSignatureEventArgs
            RaiseEvent GetSignature(Me, e)
            mSignature = e.Signature
            mSignatureData = e.SignatureData
            mStatus.Show()
        End If

        'Sett riktig printer
        Select Case OrderDocument.Printer
            Case OrderDocumentPrinter.CashPrinter
                ' The OPOS path is taken only for a real print with an active OPOS printer and no
                ' A5, e-mail, SMS or label output. It prints the receipt directly and returns,
                ' bypassing mPrintDocument, the fonts and the validity check below. Otherwise the
                ' cash printer's Windows name from setup is used.
                If Not printPreview AndAlso _
                    OposPrinter.IsActive AndAlso _
                    Not OrderDocument.A5Size AndAlso _
                    Not OrderDocument.SendAsEmail AndAlso _
                    Not OrderDocument.SendAsSMS AndAlso _
                    OrderDocument.LabelCount = 0 Then

                    Bong_OPOS(OposPrinter.Printer)
                    Exit Sub
                Else
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                End If
            ' Each remaining target maps to a printer name configured in mSetup. NoPrint has
            ' already returned, and a value not listed here keeps whatever PrinterName was set
            ' before.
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

        'Klar font
        SetUpFonts()

        ' A custom line font is built only for sizes 4 through 19, excluding 10. For example, size
        ' 8 asks GetFont for Calibri 9 with Arial 8 as the second choice, while sizes 10, 3 or 25
        ' use StdFont.
        If OrderDocument.LineFontSize <> 10 AndAlso _
            OrderDocument.LineFontSize > 3 AndAlso _
            OrderDocument.LineFontSize < 20 Then

            LneFont = GetFont("Calibri", OrderDocument.LineFontSize + 1, FontStyle.Regular, "Arial", OrderDocument.LineFontSize)
        Else
            LneFont = StdFont
        End If
        ' The italic and info fonts are derived from the line font. The info font is 80 percent of
        ' the line font's point size, for example 8 pt from a 10 pt line font.
        ItlFont = New Drawing.Font(LneFont, FontStyle.Italic)
        InfoFont = New Drawing.Font(LneFont.FontFamily, LneFont.SizeInPoints * 0.8)

        ' An empty name becomes Nothing so PrinterSettings falls back to the default printer. If
        ' the printer is still not valid, a WarningException stops the print before any handler is
        ' wired.
        If mPrintDocument.PrinterSettings.PrinterName = String.Empty Then mPrintDocument.PrinterSettings.PrinterName = Nothing
        If Not mPrintDocument.PrinterSettings.IsValid Then Throw New System.ComponentModel.WarningException("Ugyldig skriver")

        'Nullstill
        RemoveHandler mPrintDocument.PrintPage, AddressOf A4_PrintPage
        ' All four page handlers and the font handler are removed before the ones for this
        ' document are added. Because mPrintDocument is reused, a handler left from an earlier
        ' call would otherwise draw on top of the new layout. The controller is reset because the
        ' e-mail and signature branches replace it with a preview controller.
        RemoveHandler mPrintDocument.PrintPage, AddressOf A5_PrintPage
        RemoveHandler mPrintDocument.PrintPage, AddressOf PrintDocument_PrintPage
        RemoveHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
        RemoveHandler mPrintDocument.BeginPrint, AddressOf mPrintDocument_MakeFontsAndBrushes
        mPrintDocument.PrintController = New StandardPrintController
        mPrintDocument.OriginAtMargins = False

        ' A5 documents use the A5 handler. Otherwise a printable width under 500 (hundredths of an
        ' inch, so 5 inches) is treated as a receipt roll. An 80 mm roll, about 315, gets the Bong
        ' handler, while A4, about 800, gets 40/30 margins, origin at the margins and the A4
        ' handler.
        If OrderDocument.A5Size Then
            AddHandler mPrintDocument.PrintPage, AddressOf A5_PrintPage
        Else
            If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500.0! Then
                AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
            Else
                mPrintDocument.DefaultPageSettings.Margins = New Printing.Margins(40, 40, 30, 30)
                mPrintDocument.OriginAtMargins = True
                AddHandler mPrintDocument.PrintPage, AddressOf A4_PrintPage
            End If
        End If


        'Har ordremalen en PrintDocument
        If OrderDocument.PrintDocument.ID > 0 Then
            ' A linked PrintDocument (ID above 0) adds a second PrintPage handler that runs after
            ' the layout handler on every page. It also adds a BeginPrint handler that prepares
            ' that document's fonts and brushes.
            AddHandler mPrintDocument.PrintPage, AddressOf PrintDocument_PrintPage
            AddHandler mPrintDocument.BeginPrint, AddressOf mPrintDocument_MakeFontsAndBrushes
        End If

        ' Preview opens a dialog at the working-area height, then narrows it to the preview
        ' control's preferred width plus 60. Nothing is sent or printed in this branch.
        If printPreview Then
            Using printpanel As New PrintPreviewDialog
                printpanel.StartPosition = FormStartPosition.CenterScreen
                printpanel.Height = My.Computer.Screen.WorkingArea.Height
                printpanel.Width = 900
                printpanel.Name = "Ordremal preview"
                printpanel.PrintPreviewControl.Zoom = 1
                printpanel.PrintPreviewControl.AutoZoom = True
                printpanel.Document = mPrintDocument
                printpanel.Width = printpanel.PrintPreviewControl.PreferredSize.Width + 60
                mStatus.Hide()
                printpanel.ShowDialog()
                mStatus.Show()
            End Using
        Else
            ' For e-mail, the pages are rendered into memory by a PreviewPrintController instead
            ' of going to the printer. Each page image is then drawn full-page into a PDF using
            ' the document's paper size and orientation. The PDF is saved to a temp file that
            ' becomes the attachment.
            If OrderDocument.SendAsEmail Then
                'Send ordremalen på mail til kunden
                mStatus.DisplayText(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_Print_GererateEmailDocument, OrderDocument.Name))
                Dim printController = New Printing.PreviewPrintController
                mPrintDocument.PrintController = printController
                mPrintDocument.Print()
                Dim fileName = System.IO.Path.GetTempFileName
                Dim pageInfoArray = printController.GetPreviewPageInfo
                ' If rendering yields no pages, no PDF is written, but the empty file created by
                ' GetTempFileName is still attached below.
                If pageInfoArray.Length > 0 Then
                    Dim pdf As New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                    pdf.FontType = FontTypeEnum.Embedded
                    pdf.DrawImage(pageInfoArray(0).Image, pdf.PageRectangle)
                    For n = 1 To pageInfoArray.Length - 1
                        pdf.NewPage()
                        pdf.DrawImage(pageInfoArray(n).Image, pdf.PageRectangle)
                    Next
                    pdf.Save(fileName)

                    ' When a signature exists and a signature folder is configured, the same PDF
                    ' is also kept as OrderTemplate_Document_OrderID.pdf in that folder.
                    ' Characters that are invalid in file names are replaced by spaces. The setup
                    ' object is created on first use.
                    If Me.mSignature IsNot Nothing Then
                        If Me.mSetupPrinting Is Nothing Then Me.mSetupPrinting = New SetupPrinting
                        If Not String.IsNullOrEmpty(Me.mSetupPrinting.SignaturePdfPath) Then
                            Dim destFileName As String = Me.mOrder.OrderTemplate.Name & "_" & Me.mOrderDocument.Name & "_" & Me.mOrder.ID & ".pdf"
                            For Each invalidChar In System.IO.Path.GetInvalidFileNameChars
                                destFileName = destFileName.Replace(invalidChar, " ")
                            Next
                            destFileName = Path.Combine(Me.mSetupPrinting.SignaturePdfPath, destFileName)
                            If File.Exists(destFileName) Then
                                Dim n As Integer = 2
                                destFileName = Path.ChangeExtension(destFileName, "_" & n & ".pdf")
                                Do While File.Exists(destFileName)
                                    destFileName = Path.ChangeExtension(destFileName, "_" & n & ".pdf")
                                Loop
                            End If
                            pdf.Save(destFileName)

                            ' The raw signature bytes, when present, are written next to the PDF
                            ' under the same name with a .bin extension. FileMode.Create
                            ' overwrites any existing file of that name.
                            If Me.mSignatureData IsNot Nothing Then
                                Dim fs As New System.IO.FileStream(Path.ChangeExtension(destFileName, ".bin"), IO.FileMode.Create)
                                fs.Write(Me.mSignatureData, 0, Me.mSignatureData.Length)
                                fs.Close()
                            End If
                        End If
                    End If
                End If
                ' The first attachment points at the temp PDF but carries a readable name,
                ' Document_OrderID.pdf, for the mail client.
                Dim fil(0) As SimpleMapi.FileInfo
                fil(0).FileName = OrderDocument.Name & "_" & mOrder.ID & ".pdf"
                fil(0).PathName = fileName

                ' The optional XML attachment describes the order with a customer block and the
                ' order header. The delivery block is written only when a delivery name is set,
                ' and Info only when it is not blank. One OrderLine element follows for each line
                ' in the sorted mOrderLines order.
                If OrderDocument.AttachXML Then
                    Dim xmlfileName = System.IO.Path.GetTempFileName
                    Dim xmlWriter As New XmlTextWriter(xmlfileName, Nothing)
                    xmlWriter.WriteStartDocument()
                    xmlWriter.WriteComment("GaldeRel Xml")
                    xmlWriter.WriteStartElement("SalesOrders")

                    xmlWriter.WriteStartElement("Order")
                    xmlWriter.WriteStartElement("Customer")
                    xmlWriter.WriteElementString("CustomerNo", mOrder.Customer.CustomerNo)
                    xmlWriter.WriteElementString("Name", mOrder.Customer.Name)
                    xmlWriter.WriteElementString("MailingAddress", mOrder.Customer.MailingAddress)
                    xmlWriter.WriteElementString("MailingAddress2", mOrder.Customer.MailingAddress2)
                    xmlWriter.WriteElementString("MailingZip", mOrder.Customer.MailingZip)
                    xmlWriter.WriteElementString("MailingCity", mOrder.Customer.MailingCity)
                    xmlWriter.WriteElementString("CompanyNo", mOrder.Customer.CompanyNo)
                    xmlWriter.WriteElementString("Telephone", mOrder.Customer.Telephone)
                    xmlWriter.WriteElementString("Telefax", mOrder.Customer.Telefax)
                    xmlWriter.WriteElementString("Email", mOrder.Customer.Email)
                    xmlWriter.WriteEndElement()

                    xmlWriter.WriteElementString("OrderNo", mOrder.ID)
                    xmlWriter.WriteElementString("OrderDate", mOrder.OrderDate)
                    xmlWriter.WriteElementString("OurRef", mOrder.Employee.Name)
                    xmlWriter.WriteElementString("YourRef", mOrder.YourRef)
                    xmlWriter.WriteElementString("Reference", mOrder.Reference)
                    If mOrder.DeliveryDate IsNot Nothing Then
                        xmlWriter.WriteElementString("DeliveryDate", mOrder.DeliveryDate.Value)
                    End If

                    If mOrder.ShippingMethod.ID > 0 Then
                        xmlWriter.WriteElementString("ShippingMethod", mOrder.ShippingMethod.Name)
                    End If

                    'Leveringsadresse angitt
                    If Not String.IsNullOrWhiteSpace(mOrder.DeliveryName) Then
                        xmlWriter.WriteStartElement("Delivery")
                        xmlWriter.WriteElementString("Name", mOrder.DeliveryName)
                        xmlWriter.WriteElementString("Address1", mOrder.DeliveryAddress1)
                        xmlWriter.WriteElementString("Address2", mOrder.DeliveryAddress2)
                        xmlWriter.WriteElementString("Zip", mOrder.DeliveryZip)
                        xmlWriter.WriteElementString("City", mOrder.DeliveryCity)
                        xmlWriter.WriteElementString("Telephone", mOrder.DeliveryPhone)
                        xmlWriter.WriteEndElement()
                    End If

                    'Ordreinfo
                    If Not String.IsNullOrWhiteSpace(mOrder.Info) Then
                        xmlWriter.WriteElementString("Info", mOrder.Info)
                    End If

                    xmlWriter.WriteStartElement("OrderLines") 'Start OrderLines
                    For Each orderLine In mOrderLines
                        xmlWriter.WriteStartElement("OrderLine")
                        ' Lines with a size/colour variant (ID above 0) take the EAN and supplier
                        ' number from the variant, falling back to the article's first EAN or
                        ' supplier number when the variant's value is empty. Colour and size are
                        ' written only when their IDs are above 0, and their codes only when they
                        ' are not blank.
                        If orderLine.SizeColor.ID > 0 Then
                            If orderLine.SizeColor.EanNoString <> String.Empty Then
                                xmlWriter.WriteElementString("EanCode", orderLine.SizeColor.EanNoString)
                            Else
                                xmlWriter.WriteElementString("EanCode", orderLine.Article.FirstEanNo)
                            End If
                            xmlWriter.WriteElementString("SizeColor", orderLine.SizeColor.ToString)
                            If String.IsNullOrWhiteSpace(orderLine.SizeColor.SupplierArtNo) Then
                                xmlWriter.WriteElementString("SupplierArtNo", orderLine.Article.SupplierArticleNo)
                            Else
                                xmlWriter.WriteElementString("SupplierArtNo", orderLine.SizeColor.SupplierArtNo)
                            End If
                            If Not String.IsNullOrWhiteSpace(orderLine.SizeColor.SizeInfo) Then
                                xmlWriter.WriteElementString("SizeInfo", orderLine.SizeColor.SizeInfo)
                            End If
                            If orderLine.SizeColor.Color.ID > 0 Then
                                xmlWriter.WriteElementString("Color", orderLine.SizeColor.Color.Name)
                                If Not String.IsNullOrWhiteSpace(orderLine.SizeColor.Color.Code) Then
                                    xmlWriter.WriteElementString("ColorCode", orderLine.SizeColor.Color.Code)
                                End If

                            End If
                            If orderLine.SizeColor.Size.ID > 0 Then
                                xmlWriter.WriteElementString("Size", orderLine.SizeColor.Size.Name)
                                If Not String.IsNullOrWhiteSpace(orderLine.SizeColor.Size.Code) Then
                                    xmlWriter.WriteElementString("SizeCode", orderLine.SizeColor.Size.Code)
                                End If
                            End If
                        Else
                            xmlWriter.WriteElementString("EanCode", orderLine.Article.FirstEanNo)
                            xmlWriter.WriteElementString("SupplierArtNo", orderLine.Article.SupplierArticleNo)
                        End If
                        If Not String.IsNullOrWhiteSpace(orderLine.Article.NobbNo) Then
                            xmlWriter.WriteElementString("NobbNo", orderLine.Article.NobbNo)
                        End If
                        If Not String.IsNullOrWhiteSpace(orderLine.Article.ProducerArticleNo) Then
                            xmlWriter.WriteElementString("ProducerArticleNo", orderLine.Article.ProducerArticleNo)
                        End If
                        xmlWriter.WriteElementString("Description", orderLine.Description)
                        xmlWriter.WriteElementString("ArticleNo", orderLine.ArticleNo)
                        ' Numeric values are converted to strings implicitly with the current
                        ' culture, so a price of 12.5 can be written as 12,5 under a culture with
                        ' a decimal comma.
                        xmlWriter.WriteElementString("Count", orderLine.Count)
                        xmlWriter.WriteElementString("Price", orderLine.Price)
                        xmlWriter.WriteElementString("NetPrice", orderLine.NetPrice)
                        xmlWriter.WriteElementString("Discount", orderLine.Discount)
                        xmlWriter.WriteElementString("Info", orderLine.Info)
                        xmlWriter.WriteEndElement()
                    Next
                    xmlWriter.WriteEndElement() 'End OrderLines
                    xmlWriter.WriteEndElement() '/Order
                    xmlWriter.WriteEndElement() '/SalesOrders

                    xmlWriter.WriteEndDocument()
                    xmlWriter.Close()

                    ' The array grows to two entries so the XML is sent as a second attachment.
                    ' Its name joins the document name, the two setup names (through
                    ' DivideByUnderscore) and the order ID.
                    ReDim Preserve fil(1)
                    fil(1).FileName = OrderDocument.Name & "_" & DivideByUnderscore(mSetup.Name, mSetup.Name2) & "_" & mOrder.ID & ".xml"
                    fil(1).PathName = xmlfileName
                End If

                ' The status window is unloaded before the mail client opens and recreated
                ' afterwards, because other code may still report progress through mStatus.
                mStatus.Unload()
                ' The subject is the document name followed by the order ID, and the body is
                ' DocumentText2 with field codes replaced. A failed send shows the MAPI error
                ' unless the message is the user-cancel text.
                If Not SimpleMapi.SendMail(mOrder.Customer.Email, String.Empty, OrderDocument.Name & " " & mOrder.ID, ReplaceFieldCodes(OrderDocument.DocumentText2), fil) Then
                    If SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(SimpleMapi.Error)
                End If
                mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, mOrder.ID))
                System.IO.File.Delete(fileName)
            ElseIf OrderDocument.SendAsSMS Then
                'Send ordremalen på sms til kunden
                mStatus.Unload()

                ' The SMS text is DocumentText with field codes replaced. With StatusQR, a status
                ' link is appended whose code is the licence number, server and database name and
                ' order ID, tab-separated, passed through Encrypting.Encrypt and URL-encoded. When
                ' DocumentText is blank, the link is the whole message.
                Dim e As SendSMSEventArgs
                If mOrderDocument.StatusQR Then
                    If String.IsNullOrWhiteSpace(OrderDocument.DocumentText) Then
                        e = New SendSMSEventArgs(Nothing, "Se status for ordren her: http://status.example/OrderStatus.aspx?code=" & System.Web.HttpUtility.UrlEncode(Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & Database.GetServerAndDbName & vbTab & mOrder.ID, "13x37")))
                    Else
                        e = New SendSMSEventArgs(Nothing, ReplaceFieldCodes(OrderDocument.DocumentText) & vbNewLine & vbNewLine & "Se status for ordren her: http://status.example/OrderStatus.aspx?code=" & System.Web.HttpUtility.UrlEncode(Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & Database.GetServerAndDbName & vbTab & mOrder.ID, "13x37")))
                    End If
                Else
                    e = New SendSMSEventArgs(Nothing, ReplaceFieldCodes(OrderDocument.DocumentText))
                End If

                ' The first valid mobile number is used, checked in this order: delivery phone,
                ' customer telephone, customer phone. If none is valid, SendSMS is still raised
                ' with an empty number list.
                If SMS.MobileNo.IsValid(mOrder.DeliveryPhone) Then
                    e.Numbers.Add(mOrder.DeliveryPhone)
                ElseIf SMS.MobileNo.IsValid(mOrder.Customer.Telephone) Then
                    e.Numbers.Add(mOrder.Customer.Telephone)
                ElseIf SMS.MobileNo.IsValid(mOrder.Customer.Phone) Then
                    e.Numbers.Add(mOrder.Customer.Phone)
                End If
                RaiseEvent SendSMS(Me, e)
                mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, mOrder.ID))
            ElseIf OrderDocument.LabelCount <> 0 Then
                'Skriver ut etikettene
                Dim labelCount = OrderDocument.LabelCount
                ' A negative label count means the user is asked, with that count as the suggested
                ' value. For example, -1 opens the prompt and the number entered replaces it. The
                ' status window is closed during the prompt and recreated afterwards.
                If OrderDocument.LabelCount < 0 Then
                    Dim info As New PELLANOR.ValueWantedEventArgs(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_Print_NumberOfOrderLabels, OrderDocument.LabelCount, GetType(Integer), String.Empty)
                    mStatus.Unload()
                    UserInput.RaiseValueWanted(Me, info)
                    labelCount = CInt(info.value)
                    mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, mOrder.ID))
                End If

                ' One label entry covers the whole order with the chosen count. A layout ID of 0
                ' means no layout is set, so the order-barcode layout is built instead. Labels go
                ' to the printer name resolved above through PrintArticleLabel, not through
                ' mPrintDocument's page handlers.
                Dim labels As New PrintArticleLabel
                labels.ArticleLabels.Add(New ArticleLabel(Nothing, labelCount, mOrder))
                Dim layout As LabelLayout
                If OrderDocument.LabelLayout.ID = 0 Then
                    layout = PrintArticleLabel.MakeLabelLayout(ArticleLabelType.LabelOrderBarcode)
                Else
                    layout = OrderDocument.LabelLayout
                End If
                labels.PrintLabels(mPrintDocument.PrinterSettings.PrinterName, layout, False, False, False)
            Else
                ' A Copies value of 0 or less prints nothing here. When more copies are requested
                ' than the driver supports, Copies is set to 1 and the document is printed that
                ' many times. For example, 5 copies on a printer whose maximum is 1 runs five
                ' separate jobs.
                If OrderDocument.Copies > 0 Then
                    mPrintDocument.PrinterSettings.Copies = OrderDocument.Copies
                    If mPrintDocument.PrinterSettings.Copies > 1 AndAlso mPrintDocument.PrinterSettings.Copies > mPrintDocument.PrinterSettings.MaximumCopies Then
                        Dim copyCount = mPrintDocument.PrinterSettings.Copies
                        mPrintDocument.PrinterSettings.Copies = 1
                        For n = 1 To copyCount
                            mPrintDocument.Print()
                        Next
                    Else
                        mPrintDocument.Print()
                    End If
                End If

                ' After a normal print, a signed document is rendered again into memory and saved
                ' as a PDF in the signature folder, as in the e-mail branch, with the signature
                ' bytes beside it. The preview controller stays on mPrintDocument until the next
                ' Print call resets it.
                If mSignature IsNot Nothing Then
                    If Me.mSetupPrinting Is Nothing Then Me.mSetupPrinting = New SetupPrinting
                    If Not String.IsNullOrEmpty(Me.mSetupPrinting.SignaturePdfPath) Then
                        'Signaturen satt, sjekk om signaturen er angitt til pdf
                        Dim printController = New PreviewPrintController
                        mPrintDocument.PrintController = printController
                        mPrintDocument.Print()
                        Dim pageInfoArray() As PreviewPageInfo = printController.GetPreviewPageInfo
                        If pageInfoArray.Length > 0 Then
                            Dim pdf As New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
                            pdf.FontType = FontTypeEnum.Embedded
                            pdf.DrawImage(pageInfoArray(0).Image, pdf.PageRectangle)
                            For n As Integer = 1 To pageInfoArray.Length - 1
                                pdf.NewPage()
                                pdf.DrawImage(pageInfoArray(n).Image, pdf.PageRectangle)
                            Next
                            Dim destFileName As String = Me.mOrder.OrderTemplate.Name & "_" & Me.mOrderDocument.Name & "_" & Me.mOrder.ID & ".pdf"
                            For Each invalidChar In System.IO.Path.GetInvalidFileNameChars
                                destFileName = destFileName.Replace(invalidChar, " ")
                            Next
                            destFileName = Path.Combine(Me.mSetupPrinting.SignaturePdfPath, destFileName)
                            If File.Exists(destFileName) Then
                                Dim n As Integer = 2
                                destFileName = Path.ChangeExtension(destFileName, "_" & n & ".pdf")
                                Do While File.Exists(destFileName)
                                    destFileName = Path.ChangeExtension(destFileName, "_" & n & ".pdf")
                                Loop
                            End If
                            pdf.Save(destFileName)

                            If Me.mSignatureData IsNot Nothing Then
                                Dim fs As New System.IO.FileStream(Path.ChangeExtension(destFileName, ".bin"), IO.FileMode.Create)
                                fs.Write(Me.mSignatureData, 0, Me.mSignatureData.Length)
                                fs.Close()
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins the two values with an underscore only when both are non-blank, and then leaves them
    ''' untrimmed. Otherwise it returns the trimmed values run together. For example, ("A", "B")
    ''' gives "A_B", and ("Shop", " ") gives "Shop".
    ''' </summary>
    Private Function DivideByUnderscore(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            Return value1 & "_" & value2
        Else
            Return Trim(value1) & Trim(value2)
        End If
    End Function

    ''' <summary>
    ''' Works the same way with a comma and space: ("A", "B") gives "A, B", and (" ", "B") gives
    ''' "B".
    ''' </summary>
    Private Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            Return value1 & ", " & value2
        Else
            Return Trim(value1) & Trim(value2)
        End If
    End Function

    ''' <summary>
    ''' Skips Nothing and empty strings but keeps whitespace-only ones. For example, DivideBy(" - ",
    ''' "A", "", "B") gives "A - B", and when no value is non-empty the result is an empty string.
    ''' </summary>
    Private Function DivideBy(Divider As String, ParamArray value() As String) As String
        Dim Values As New List(Of String)
        For Each o In value
            If Not String.IsNullOrEmpty(o) Then Values.Add(o)
        Next
        Return Join(Values.ToArray, Divider)
    End Function

    ''' <summary>
    ''' Adds the prefix only to a non-empty value, so an empty or Nothing value is returned as it is
    ''' and no lone prefix is printed.
    ''' </summary>
    Private Function Prefix(ByVal Pre As String, ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        Else
            Return Pre & value
        End If
    End Function

End Class
