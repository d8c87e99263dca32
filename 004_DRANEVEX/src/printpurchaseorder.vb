' Prints one supplier purchase order on A4, or renders it to page images that become a PDF mailed
' through SimpleMapi, optionally with an XML copy of the order. Both public entry points need
' PurchaseOrder set first. Each one resets the shared job state (setup, logo, line cursor, page
' count, price and currency flags), picks Culture from the supplier's layout, hooks OnBeginPrint
' and Purchaseorder_PrintPage to a new PrintDocument, and calls Print. OnBeginPrint forces A4
' portrait once per job. The print document then calls Purchaseorder_PrintPage once per page: it
' redraws the header and footer and continues the order lines from mCurrentLine, setting
' HasMorePages while lines, the total or the closing text still remain.
Imports System.Globalization
Imports PELLANOR
Public Class PrintPurchaseOrder
    ''' <summary>
    ''' Backed by mPurchaseOrder. It must be set before SendToPrinter or MailPurchaseOrder, because
    ''' both read its Supplier before anything is printed.
    ''' </summary>
    Public Property PurchaseOrder As PurchaseOrder
        Get
            Return mPurchaseOrder
        End Get
        Set(value As PurchaseOrder)
            mPurchaseOrder = value
        End Set
    End Property

    ''' <summary>
    ''' The converter attribute applies wherever the enum is shown through TypeDescriptor-based UI.
    ''' Norwegian and Internal share one culture and document name. Internal differs only in the
    ''' article number it prints. English switches to en-GB text with dates shown year-month-day.
    ''' </summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(LocalizedEnumConverter))>
    Public Enum PurchaseOrderLayout
        Norwegian = 0
        English = 1
        Internal = 2
    End Enum

    'Felles
    Private mPurchaseOrder As PurchaseOrder
    ''' <summary>
    ''' Job state below is reset at the start of each SendToPrinter or MailPurchaseOrder call and
    ''' then read and advanced by Purchaseorder_PrintPage across its per-page calls.
    ''' </summary>
    Private mSetup As Setup
    Private mSetupPrinting As SetupPrinting
    Private mImage As System.Drawing.Image
    ''' <summary>
    ''' Index of the next order line to draw. It survives between PrintPage calls, so a page that
    ''' runs out of room leaves it on the line that did not fit, and the next page starts there.
    ''' </summary>
    Private mCurrentLine As Integer
    ''' <summary>
    ''' Incremented once per PrintPage call and printed as the page number.
    ''' </summary>
    Private mPageCount As Integer
    ''' <summary>
    ''' Per-call override that hides the price, discount and amount columns and the total, even when
    ''' the setup enables prices.
    ''' </summary>
    Private mdoNotPrintPrices As Boolean
    ''' <summary>
    ''' Set when any line is printed with a supplier-currency price instead of a net amount. Once
    ''' true, the order total is skipped for the rest of the job.
    ''' </summary>
    Private mCurrencyPrinted As Boolean

    ''' <summary>
    ''' A new PrintDocument is created for each job, and the handlers are attached with AddHandler
    ''' to that new instance.
    ''' </summary>
    Private WithEvents mPrintDocument As Drawing.Printing.PrintDocument
    Private StdFont As Drawing.Font
    Private BldFont As Drawing.Font
    Private LrgFont As Drawing.Font
    Private SmlFont As Drawing.Font
    Private FrmFont As Drawing.Font
    Private FrmBldFont As Drawing.Font
    Private LrgBldFont As Drawing.Font
    Private ExLFont As Drawing.Font
    ''' <summary>
    ''' Right aligns numeric columns and the page number to the right edge of their boxes. Center is
    ''' used for the footer lines.
    ''' </summary>
    Private Right As System.Drawing.StringFormat
    Private Center As System.Drawing.StringFormat

    ''' <summary>
    ''' Chosen per job. It drives the resource-string lookups and most number and date formatting in
    ''' PrintPage.
    ''' </summary>
    Private Culture As CultureInfo

    Public Sub New()
        ' Each font is requested as Calibri. If the system substitutes another family, so that
        ' Name differs, the font is recreated as Arial one point smaller, which keeps the layout
        ' metrics close.
        StdFont = New System.Drawing.Font("Calibri", 11, System.Drawing.FontStyle.Regular)
        If StdFont.Name <> "Calibri" Then StdFont = New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
        BldFont = New System.Drawing.Font("Calibri", 11, System.Drawing.FontStyle.Bold)
        If BldFont.Name <> "Calibri" Then BldFont = New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold)
        LrgFont = New System.Drawing.Font("Calibri", 13, System.Drawing.FontStyle.Regular)
        If LrgFont.Name <> "Calibri" Then LrgFont = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
        ExLFont = New System.Drawing.Font("Calibri", 15, System.Drawing.FontStyle.Regular)
        If ExLFont.Name <> "Calibri" Then ExLFont = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular)
        LrgBldFont = New System.Drawing.Font("Calibri", 13, System.Drawing.FontStyle.Bold)
        If LrgBldFont.Name <> "Calibri" Then LrgBldFont = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
        SmlFont = New System.Drawing.Font("Calibri", 9, System.Drawing.FontStyle.Regular)
        If SmlFont.Name <> "Calibri" Then SmlFont = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)
        FrmFont = New System.Drawing.Font("Calibri", 7.5, System.Drawing.FontStyle.Regular)
        If FrmFont.Name <> "Calibri" Then FrmFont = New System.Drawing.Font("Arial", 6.5, System.Drawing.FontStyle.Regular)
        FrmBldFont = New System.Drawing.Font("Calibri", 7.5, System.Drawing.FontStyle.Bold)
        If FrmBldFont.Name <> "Calibri" Then FrmBldFont = New System.Drawing.Font("Arial", 6.5, System.Drawing.FontStyle.Bold)
        ' FormatFlags 0 leaves wrapping enabled, so text placed in a RectangleF with these formats
        ' can still wrap inside its box.
        Right = New System.Drawing.StringFormat()
        Right.Alignment = Drawing.StringAlignment.Far
        Right.FormatFlags = 0
        Center = New System.Drawing.StringFormat()
        Center.Alignment = Drawing.StringAlignment.Center
        Center.FormatFlags = 0
    End Sub

    ''' <summary>
    ''' An empty Printer keeps the system default printer. An invalid name throws a WarningException
    ''' before anything is printed.
    ''' </summary>
    Public Overloads Sub SendToPrinter(ByVal Printer As String, Optional ByVal doNotPrintPrices As Boolean = False)

        mPrintDocument = New Drawing.Printing.PrintDocument
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint
        mSetup = New Setup
        mSetupPrinting = New SetupPrinting
        mImage = mSetup.Logo
        mCurrentLine = 0
        mPageCount = 0
        mdoNotPrintPrices = doNotPrintPrices
        mCurrencyPrinted = False
        If Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = Printer
        If Not mPrintDocument.PrinterSettings.IsValid Then Throw New System.ComponentModel.WarningException("Skriveren er ugyldig. " & mPrintDocument.PrinterSettings.PrinterName)
        ' Only the listed layout values attach a PrintPage handler. The two branches differ only
        ' in document name and culture.
        Select Case mPurchaseOrder.Supplier.PurchaseOrderLayout
            Case PurchaseOrderLayout.Norwegian, PurchaseOrderLayout.Internal
                mPrintDocument.DocumentName = "Bestilling"
                Culture = CultureInfo.GetCultureInfo(1044)
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
            Case PurchaseOrderLayout.English
                mPrintDocument.DocumentName = "Purchase order"
                ' The cached en-GB culture is read-only, so it is cloned to make it writable. Its
                ' date format is then replaced with a cloned invariant one whose short pattern is
                ' yyyy-MM-dd, which the "d" format in PrintPage uses for the order and delivery
                ' dates.
                Culture = CultureInfo.GetCultureInfo("en-GB").Clone()
                Culture.DateTimeFormat = DateTimeFormatInfo.InvariantInfo.Clone()
                Culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
        End Select
        ' Print runs synchronously: BeginPrint fires first, then PrintPage repeatedly until a page
        ' ends with HasMorePages False.
        mPrintDocument.Print()
    End Sub

    ''' <summary>
    ''' Despite the Printer parameter, nothing goes to paper: pages are rendered in memory, turned
    ''' into a PDF and mailed to the supplier's e-mail address.
    ''' </summary>
    Public Overloads Sub MailPurchaseOrder(ByVal Printer As String, Optional ByVal doNotPrintPrices As Boolean = False)
        mPrintDocument = New Drawing.Printing.PrintDocument
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint
        mSetup = New Setup
        mSetupPrinting = New SetupPrinting
        mImage = mSetup.Logo
        mCurrentLine = 0
        mPageCount = 0
        mdoNotPrintPrices = doNotPrintPrices
        mCurrencyPrinted = False

        Dim MailBody As String
        ' DocumentName doubles as the mail subject and as the prefix of the XML attachment name.
        ' For every layout other than English it comes from the configured subject text, and the
        ' body comes from the configured mail text.
        Select Case mPurchaseOrder.Supplier.PurchaseOrderLayout
            Case PurchaseOrderLayout.English
                Culture = CultureInfo.GetCultureInfo("en-GB").Clone()
                Culture.DateTimeFormat = DateTimeFormatInfo.InvariantInfo.Clone()
                Culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
                mPrintDocument.DocumentName = "Purchase order"
                MailBody = "Purchase order document is attached."
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
            Case Else
                Culture = CultureInfo.GetCultureInfo(1044)
                mPrintDocument.DocumentName = mSetupPrinting.GetEmailPurchaseSubject(mSetup, mPurchaseOrder)
                MailBody = mSetupPrinting.GetEmailPurchaseText(mSetup, mPurchaseOrder)
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
        End Select

        ' A status window stays up while the PDF and XML are built. It is unloaded just before the
        ' mail dialog is shown.
        Dim Status As New JSWC.Status("Genererer bestilling for sending pr mail")
        ' The preview controller captures each page as an image instead of sending it to a
        ' printer. PrintPage detects this through IsPreview and shifts its origin accordingly.
        Dim PreviewPrintController As New Drawing.Printing.PreviewPrintController()
        mPrintDocument.PrintController = PreviewPrintController
        ' The printer still supplies the page settings and printable area even in preview. The
        ' fallback order is the given name, then the setup's printer, then Nothing, which selects
        ' the default printer.
        If Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = Printer
        If Not mPrintDocument.PrinterSettings.IsValid Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            If Not mPrintDocument.PrinterSettings.IsValid Then mPrintDocument.PrinterSettings.PrinterName = Nothing
        End If
        mPrintDocument.Print()
        ' GetTempFileName already creates an empty file. If no pages were produced, the PDF
        ' attachment still points at that empty file.
        Dim FileName As String = IO.Path.GetTempFileName
        Dim PageInfo = PreviewPrintController.GetPreviewPageInfo()
        If PageInfo.Length > 0 Then
            ' The PDF uses the paper kind and orientation left by OnBeginPrint, normally A4
            ' portrait. Each page image is stretched over the full PDF page. The document starts
            ' with one page, so only the pages after the first call NewPage.
            Dim PdfDocument As New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            PdfDocument.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            PdfDocument.DrawImage(PageInfo(0).Image, PdfDocument.PageRectangle)
            For i As Integer = 1 To PageInfo.Length - 1
                PdfDocument.NewPage()
                PdfDocument.DrawImage(PageInfo(i).Image, PdfDocument.PageRectangle)
            Next
            PdfDocument.Save(FileName)
        End If

        ' FileName is the name the recipient sees, for example Bestilling_Shop_North_123.pdf.
        ' PathName is the temp file behind it.
        Dim m_Attachments(0) As SimpleMapi.FileInfo
        m_Attachments(0).FileName = "Bestilling_" & DivideByUnderscore(mSetup.Name, mSetup.Name2) & "_" & mPurchaseOrder.ID & ".pdf"
        m_Attachments(0).PathName = FileName
        ' The XML holds one Order with a Customer block (the store, identified by the supplier's
        ' customer number), the header fields and one OrderLine per order line. Dates and numbers
        ' are passed to WriteElementString through implicit string conversion, so their format
        ' follows the thread's current culture rather than Culture.
        If mPurchaseOrder.Supplier.AttachXML Then
            Dim XmlName As String = IO.Path.GetTempFileName
            Dim xm = New Xml.XmlTextWriter(XmlName, Nothing)
            xm.WriteStartDocument()
            xm.WriteComment("GaldeRel Xml")
            xm.WriteStartElement("PurchaseOrders")
            xm.WriteStartElement("Order")
            'Customer info
            xm.WriteStartElement("Customer")
            xm.WriteElementString("CustomerNo", mPurchaseOrder.Supplier.CustomerNo)
            xm.WriteElementString("Name", mSetup.Name)
            xm.WriteElementString("MailingAddress", mSetup.MailingAddress)
            xm.WriteElementString("MailingZip", mSetup.MailingZip)
            xm.WriteElementString("MailingCity", mSetup.MailingCity)
            xm.WriteElementString("CompanyNo", mSetup.CompanyNo)
            xm.WriteElementString("Telephone", mSetup.Telephone)
            xm.WriteElementString("Telefax", mSetup.Telefax)
            xm.WriteElementString("Email", mSetup.DefaultEmail)
            xm.WriteEndElement()
            xm.WriteElementString("OrderNo", mPurchaseOrder.ID)
            xm.WriteElementString("OrderDate", mPurchaseOrder.OrderDate)
            xm.WriteElementString("OurRef", mPurchaseOrder.Employee.Name)
            xm.WriteElementString("Reference", mPurchaseOrder.Reference)
            xm.WriteElementString("DeliveryDate", mPurchaseOrder.DeliveryDate)
            xm.WriteStartElement("OrderLines")
            For Each PruchaseOrderLine In mPurchaseOrder.OrderLines
                xm.WriteStartElement("OrderLine")
                ' For a size/colour variant, the EAN is the variant's own when non-empty,
                ' otherwise the article's first EAN. The supplier article number comes from the
                ' variant when set, otherwise from the article. Lines without a variant always use
                ' the article's values.
                If PruchaseOrderLine.SizeColorID > 0 Then
                    Dim SizeColor As New SizeColor(PruchaseOrderLine.SizeColorID)
                    If SizeColor.EanNoString <> String.Empty Then
                        xm.WriteElementString("EanCode", SizeColor.EanNoString)
                    Else
                        xm.WriteElementString("EanCode", PruchaseOrderLine.Article.FirstEanNo)
                    End If
                    xm.WriteElementString("SizeColor", SizeColor.ToString)
                    If String.IsNullOrEmpty(SizeColor.SupplierArtNo) Then
                        xm.WriteElementString("SupplierArtNo", PruchaseOrderLine.Article.SupplierArticleNo)
                    Else
                        xm.WriteElementString("SupplierArtNo", SizeColor.SupplierArtNo)
                    End If
                Else
                    xm.WriteElementString("EanCode", PruchaseOrderLine.Article.FirstEanNo)
                    xm.WriteElementString("SupplierArtNo", PruchaseOrderLine.Article.SupplierArticleNo)
                End If
                xm.WriteElementString("Description", PruchaseOrderLine.Description)
                xm.WriteElementString("ArticleNo", PruchaseOrderLine.ArticleNo)
                xm.WriteElementString("Count", PruchaseOrderLine.Count)
                xm.WriteElementString("Price", PruchaseOrderLine.Price)
                xm.WriteElementString("Discount", PruchaseOrderLine.Discount)
                xm.WriteElementString("Info", PruchaseOrderLine.Info)
                xm.WriteEndElement()
            Next
            ' These three calls close OrderLines, Order and PurchaseOrders, in that order. Close
            ' then flushes the file before it is attached.
            xm.WriteEndElement()
            xm.WriteEndElement()
            xm.WriteEndElement()
            xm.WriteEndDocument()
            xm.Close()
            ' Preserve keeps the PDF entry at index 0 while the array grows to two entries.
            ReDim Preserve m_Attachments(1)
            m_Attachments(1).FileName = mPrintDocument.DocumentName & "_" & DivideByUnderscore(mSetup.Name, mSetup.Name2) & "_" & mPurchaseOrder.ID & ".xml"
            m_Attachments(1).PathName = XmlName
        End If
        Status.Unload()
        ' The recipient is the supplier's e-mail address and the subject is DocumentName.
        If Not SimpleMapi.SendMail(mPurchaseOrder.Supplier.Email, String.Empty, mPrintDocument.DocumentName, MailBody, m_Attachments) Then
            ' A failure is shown in a message box unless SimpleMapi.Error equals the one literal
            ' compared against here.
            If SimpleMapi.Error <> "Bruker avbrøt sending" Then
                MsgBox(SimpleMapi.Error)
            End If
        End If
        ' The PDF temp file is removed once SendMail returns, whether or not sending succeeded.
        System.IO.File.Delete(FileName)
    End Sub

    ''' <summary>
    ''' Runs once per job before the first page, so every page and the PDF share the same A4
    ''' portrait settings.
    ''' </summary>
    Private Sub OnBeginPrint(sender As Object, e As Drawing.Printing.PrintEventArgs)
        Dim PrintDocument As Drawing.Printing.PrintDocument = sender
        If PrintDocument.DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
            ' The printer's own A4 entry is preferred, so its device paper code is used.
            For Each PaperSize As Drawing.Printing.PaperSize In PrintDocument.PrinterSettings.PaperSizes
                If PaperSize.Kind = Drawing.Printing.PaperKind.A4 Then
                    PrintDocument.DefaultPageSettings.PaperSize = PaperSize
                    Exit For
                End If
            Next
            If PrintDocument.DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
                ' A custom PaperSize measured in hundredths of an inch is used when the printer
                ' lists no A4 entry. RawKind is then set explicitly on it.
                PrintDocument.DefaultPageSettings.PaperSize = New Drawing.Printing.PaperSize("A4", 827, 1169)
                PrintDocument.DefaultPageSettings.PaperSize.RawKind = 9
            End If
        End If
        If PrintDocument.DefaultPageSettings.Landscape = True Then PrintDocument.DefaultPageSettings.Landscape = False
    End Sub

    Private Sub Purchaseorder_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim PrintDocument As Drawing.Printing.PrintDocument = sender
        ' In preview the Graphics origin is the paper corner, while on a printer it is the
        ' printable-area corner. Shifting by the hard margins makes the PDF pages match the
        ' printed ones.
        If PrintDocument.PrintController.IsPreview Then e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        'Fot
        Dim FodHoyde As Integer
        Dim ToppHoyde As Integer

        ' All coordinates on the page are in hundredths of an inch within the printable area, and
        ' these two values bound the page.
        Dim Hoyde As Single = e.PageSettings.PrintableArea.Height
        Dim Bredde As Single = e.PageSettings.PrintableArea.Width

        mPageCount += 1
        Dim Y As Integer = 15

        ' The logo box is 80 high, with its width following the image's aspect ratio and capped at
        ' 260. Example: a 400x100 image gives width 320, so the width becomes 260 and the height
        ' becomes 260*100/400 = 65.
        If mImage Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, LrgFont, Brushes.Black, 50, Y)
            Y += LrgFont.GetHeight(e.Graphics)
        Else
            Dim LogoHoyde As Integer = 80
            Dim LogoBredde As Integer = LogoHoyde * mImage.Width / mImage.Height
            If LogoBredde > 260 Then
                LogoBredde = 260
                LogoHoyde = LogoBredde * mImage.Height / mImage.Width
            End If
            Dim X1 As Integer = 15
            Dim Y1 As Integer = Y
            e.Graphics.DrawImage(mImage, New RectangleF(X1, Y1, LogoBredde, LogoHoyde))
        End If

        ' FodHoyde sits one bold and two regular footer lines above the bottom edge. A rule is
        ' drawn there, followed by three centred lines: the store name, the address and phone
        ' line, and the contact and bank line.
        FodHoyde = Hoyde - FrmBldFont.GetHeight(e.Graphics) - FrmFont.GetHeight(e.Graphics) * 2
        ToppHoyde = FodHoyde
        e.Graphics.DrawLine(Pens.Black, 0, ToppHoyde, Bredde, ToppHoyde)
        e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, ToppHoyde, Bredde, FrmBldFont.GetHeight(e.Graphics)), Center)
        ToppHoyde = ToppHoyde + FrmBldFont.GetHeight(e.Graphics)
        Dim Txt = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
        If mSetup.VisitingAddress <> String.Empty Then Txt = Txt & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", Culture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
        If mSetup.Telephone <> String.Empty Then Txt = Txt & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture) & ": " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then Txt = Txt & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ": " & mSetup.Telefax
        e.Graphics.DrawString(Txt, FrmFont, Brushes.Black, New RectangleF(0, ToppHoyde, Bredde, ToppHoyde), Center)
        ToppHoyde = ToppHoyde + FrmFont.GetHeight(e.Graphics)
        Txt = String.Empty
        If mSetup.CompanyEmail <> String.Empty Then Txt &= mSetup.CompanyEmail
        ' The separator is added only when Txt already holds something. Example: with only web and
        ' IBAN set, the line reads "web - IBAN: x" with no leading dash.
        If mSetup.CompanyWeb <> String.Empty Then Txt &= If(String.IsNullOrEmpty(Txt), Nothing, " - ") & mSetup.CompanyWeb
        If mSetup.CompanyNo <> String.Empty Then Txt &= If(String.IsNullOrEmpty(Txt), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture) & ": " & mSetup.CompanyNo
        If mSetup.IBAN <> String.Empty Then Txt &= If(String.IsNullOrEmpty(Txt), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture) & ": " & mSetup.IBAN
        If mSetup.BIC <> String.Empty Then Txt &= If(String.IsNullOrEmpty(Txt), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture) & ": " & mSetup.BIC
        e.Graphics.DrawString(Txt, FrmFont, Brushes.Black, New RectangleF(0, ToppHoyde, Bredde, ToppHoyde), Center)

        'Kunde og ordreinfo
        Hoyde = FodHoyde - 2
        ' The supplier's address block sits at the left, from Y=100. YNorge records its bottom
        ' plus a 5-unit gap.
        Y = 100
        e.Graphics.DrawString(mPurchaseOrder.Supplier.Name, StdFont, Brushes.Black, 50, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mPurchaseOrder.Supplier.MailingAddress, StdFont, Brushes.Black, 50, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mPurchaseOrder.Supplier.MailingZip & "  " & mPurchaseOrder.Supplier.MailingCity, StdFont, Brushes.Black, 50, Y)
        Y = Y + StdFont.GetHeight(e.Graphics) + 5
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ":" & mPurchaseOrder.Supplier.Telefax, StdFont, Brushes.Black, 50, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        Dim YNorge As Integer = Y + 5

        ' The order header sits at the right: labels start at Bredde-350 and values at Bredde-250.
        ' The dates use the "d" pattern of Culture.
        Y = 30
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PurchaseOrder", Culture) & " " & mPurchaseOrder.ID, ExLFont, Brushes.Black, Bredde - 350, Y)
        Y = Y + ExLFont.GetHeight(e.Graphics) + 5
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", Culture), StdFont, Brushes.Black, Bredde - 350, Y)
        e.Graphics.DrawString(mPurchaseOrder.OrderDate.ToString("d", Culture), StdFont, Brushes.Black, Bredde - 250, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture), StdFont, Brushes.Black, Bredde - 350, Y)
        e.Graphics.DrawString(mPurchaseOrder.Employee.Name, StdFont, Brushes.Black, Bredde - 250, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture), BldFont, Brushes.Black, Bredde - 350, Y)
        e.Graphics.DrawString(mPurchaseOrder.Reference, StdFont, Brushes.Black, Bredde - 250, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Delivery", Culture), BldFont, Brushes.Black, Bredde - 350, Y)
        e.Graphics.DrawString(mPurchaseOrder.DeliveryDate.ToString("d", Culture), StdFont, Brushes.Black, Bredde - 250, Y)
        Y = Y + StdFont.GetHeight(e.Graphics)
        ' The customer-number row is printed only when the supplier has a non-blank customer
        ' number.
        If Not String.IsNullOrWhiteSpace(mPurchaseOrder.Supplier.CustomerNo) Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), BldFont, Brushes.Black, Bredde - 350, Y)
            e.Graphics.DrawString(mPurchaseOrder.Supplier.CustomerNo, StdFont, Brushes.Black, Bredde - 250, Y)
            Y = Y + StdFont.GetHeight(e.Graphics)
        End If
        Y = Y + 5
        ' The table starts below whichever of the two header blocks ends lower.
        If Y < YNorge Then Y = YNorge

        'Bestillingslinjer
        Dim Sum As Decimal = 0
        For i As Integer = 0 To mPurchaseOrder.OrderLines.Count - 1
            Sum += mPurchaseOrder.OrderLines(i).Count
        Next
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("TotalLines", Culture) & ": " & mPurchaseOrder.OrderLines.Count & "/" & Sum.ToString("0.##", Culture), SmlFont, Brushes.Black, Bredde - 500, Y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", Culture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(Bredde - 140, Y, 100, SmlFont.Height), Right)
        Y = Y + SmlFont.GetHeight(e.Graphics)

        ' A 25-unit-high box frames the column titles.
        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(20, Y, Bredde - 40, 25))
        Y = Y + 5
        Dim I1 As Single
        Dim CountWidth As Single
        Dim UnitWidth As Single
        ' The article column starts at its title's width, so it is never narrower than the title.
        ' The other widths start at 0, and a width of 0 later means "no column".
        Dim ArticleNoWidth As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont).Width
        Dim PriceWidth As Single
        Dim DiscountWidth As Single
        Dim AmountWidth As Single
        ' First pass: measures column widths over the lines that could fit on this page, assuming
        ' one text line each. Example: 900 units of space at 18 per line measures lines
        ' mCurrentLine through mCurrentLine+50. Because widths are measured per page, columns can
        ' shift between pages.
        For I As Integer = mCurrentLine To mCurrentLine + (Hoyde - Y) / StdFont.GetHeight(e.Graphics)
            If I >= mPurchaseOrder.OrderLines.Count Then Exit For
            Dim ArtNo As String = String.Empty
            ' The Internal layout prints the store's own article number. Otherwise the supplier's
            ' number is used, but only when the article belongs to this order's supplier: the
            ' variant's number first, then the article's. This chain must stay identical to the
            ' one in the drawing loop, or the measured widths will not match the drawn text.
            If mPurchaseOrder.Supplier.PurchaseOrderLayout = PurchaseOrderLayout.Internal Then
                ArtNo = mPurchaseOrder.OrderLines(I).Article.ArticleNo
            Else
                If mPurchaseOrder.OrderLines(I).Article.Supplier.ID = mPurchaseOrder.Supplier.ID Then
                    If mPurchaseOrder.OrderLines(I).SizeColorID > 0 AndAlso Not String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(I).SizeColor.SupplierArtNo) Then
                        ArtNo = mPurchaseOrder.OrderLines(I).SizeColor.SupplierArtNo
                    Else
                        ArtNo = mPurchaseOrder.OrderLines(I).Article.SupplierArticleNo
                    End If
                End If
            End If
            ' Prefixed fallbacks, tried in this order: NOBB when it is prioritised, the variant's
            ' GTIN, the article's first EAN, the producer number, NOBB, and finally the store's
            ' own number. Example: an article from another supplier with no NOBB but an EAN prints
            ' "GTIN:" followed by that EAN.
            If String.IsNullOrWhiteSpace(ArtNo) Then
                If mSetupPrinting.PrioritizeNobb AndAlso Not String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(I).Article.NobbNo) Then
                    ArtNo = "NOBB:" & mPurchaseOrder.OrderLines(I).Article.NobbNo
                ElseIf mPurchaseOrder.OrderLines(I).SizeColorID > 0 AndAlso mPurchaseOrder.OrderLines(I).SizeColor.EanNoString <> String.Empty Then
                    ArtNo = "GTIN:" & mPurchaseOrder.OrderLines(I).SizeColor.EanNoString
                ElseIf mPurchaseOrder.OrderLines(I).Article.FirstEanNo <> String.Empty Then
                    ArtNo = "GTIN:" & mPurchaseOrder.OrderLines(I).Article.FirstEanNo
                ElseIf mPurchaseOrder.OrderLines(I).Article.ProducerArticleNo <> String.Empty Then
                    ArtNo = "Prod:" & mPurchaseOrder.OrderLines(I).Article.ProducerArticleNo
                ElseIf Not String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(I).Article.NobbNo) Then
                    ArtNo = "NOBB:" & mPurchaseOrder.OrderLines(I).Article.NobbNo
                Else
                    ArtNo = "Item:" & mPurchaseOrder.OrderLines(I).Article.ArticleNo
                End If
            End If
            I1 = e.Graphics.MeasureString(ArtNo, StdFont).Width
            If I1 > ArticleNoWidth Then ArticleNoWidth = I1
            I1 = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(I).Count.ToString("0.##"), StdFont).Width
            If I1 > CountWidth Then CountWidth = I1
            I1 = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(I).Article.Unit.Name, StdFont).Width
            If I1 > UnitWidth Then UnitWidth = I1
            I1 = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(I).Price.ToString("n"), StdFont).Width
            If I1 > PriceWidth Then PriceWidth = I1
            ' Only non-zero discounts are measured, so DiscountWidth stays 0 when every line on
            ' the page is undiscounted, and the discount column is then left out.
            If mPurchaseOrder.OrderLines(I).Discount <> 0 Then
                I1 = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(I).Discount.ToString("0.##'%';-0.##'%';"), StdFont).Width
                If I1 > DiscountWidth Then DiscountWidth = I1
            End If
            I1 = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(I).NetAmount.ToString("n"), StdFont).Width
            If I1 > AmountWidth Then AmountWidth = I1
        Next

        ' A column title widens its column only if the column already has content from the lines.
        If CountWidth > 0 Then
            I1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont).Width
            If I1 > CountWidth Then CountWidth = I1
        End If

        If PriceWidth > 0 Then
            I1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont).Width
            If I1 > PriceWidth Then PriceWidth = I1
        End If

        If DiscountWidth > 0 Then
            I1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont).Width
            If I1 > DiscountWidth Then DiscountWidth = I1
        End If

        If AmountWidth > 0 Then
            I1 = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont).Width
            If I1 > AmountWidth Then AmountWidth = I1
        End If

        Dim DescriptionPosX As Single = 30 + ArticleNoWidth + 10
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont, Brushes.Black, 30, Y)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont, Brushes.Black, DescriptionPosX, Y)

        Dim UnitPosX As Single
        Dim CountPosX As Single
        Dim PricePosX As Single
        Dim DiscountPosX As Single
        Dim AmountPosX As Single
        ' Price columns are laid out right to left with 10-unit gaps, and the count column sits
        ' directly left of the unit column. Example: Bredde 780 with widths Amount 60, Discount 0,
        ' Price 50, Unit 30, Count 25 gives Amount 690, Discount 690 (collapsed), Price 630, Unit
        ' 590, Count 565.
        If mSetupPrinting.PurchaseOrderShowPrices AndAlso Not mdoNotPrintPrices Then
            AmountPosX = Bredde - 30 - AmountWidth
            If DiscountWidth > 0 Then
                DiscountPosX = AmountPosX - 10 - DiscountWidth
            Else
                DiscountPosX = AmountPosX
            End If
            PricePosX = DiscountPosX - 10 - PriceWidth
            UnitPosX = PricePosX - 10 - UnitWidth
            CountPosX = UnitPosX - CountWidth
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(CountPosX, Y, CountWidth, 20), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont, Brushes.Black, New RectangleF(PricePosX, Y, PriceWidth, 20), Right)
            If DiscountWidth > 0 Then e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont, Brushes.Black, New RectangleF(DiscountPosX, Y, DiscountWidth, 20), Right)
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont, Brushes.Black, New RectangleF(AmountPosX, Y, AmountWidth, 20), Right)
        Else
            ' Without prices, the unit column is flush with the right edge and the count sits
            ' directly left of it.
            UnitPosX = Bredde - 30 - UnitWidth
            CountPosX = UnitPosX - CountWidth
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(CountPosX, Y, CountWidth, 20), Right)
        End If

        ' The 5 already added plus 28 clears the 25-high title box with a small gap.
        Y = Y + 28

        ' Second pass: draws lines using their real wrapped heights. If a line plus its info text
        ' does not fit above Hoyde, the page ends with HasMorePages set and mCurrentLine still on
        ' that line.
        e.HasMorePages = False
        Do While mCurrentLine < mPurchaseOrder.OrderLines.Count
            Dim InfoSize As SizeF
            If mPurchaseOrder.OrderLines(mCurrentLine).Info <> String.Empty Then
                ' Info text wraps in the small font to a fixed width of 620 minus the article
                ' column. The description wraps to the space between its column and the count
                ' column.
                InfoSize = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(mCurrentLine).Info, SmlFont, CInt(620 - ArticleNoWidth - 10))
            Else
                InfoSize = New SizeF(0, 0)
            End If
            Dim TextLength As SizeF = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(mCurrentLine).Description, StdFont, CInt(CountPosX - DescriptionPosX - 10))
            If (Y + TextLength.Height + InfoSize.Height) > Hoyde Then
                e.HasMorePages = True
                Exit Sub
            End If

            ' Banding follows the order-line index, not the row on the page, so the alternation
            ' continues across page breaks.
            If mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 20, Y, Bredde - 40, TextLength.Height)

            Dim ArtNo As String = String.Empty
            If mPurchaseOrder.Supplier.PurchaseOrderLayout = PurchaseOrderLayout.Internal Then
                ArtNo = mPurchaseOrder.OrderLines(mCurrentLine).Article.ArticleNo
            Else
                If mPurchaseOrder.OrderLines(mCurrentLine).Article.Supplier.ID = mPurchaseOrder.Supplier.ID Then
                    If mPurchaseOrder.OrderLines(mCurrentLine).SizeColorID > 0 AndAlso Not String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.SupplierArtNo) Then
                        ArtNo = mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.SupplierArtNo
                    Else
                        ArtNo = mPurchaseOrder.OrderLines(mCurrentLine).Article.SupplierArticleNo
                    End If
                End If
            End If
            If String.IsNullOrWhiteSpace(ArtNo) Then
                If mSetupPrinting.PrioritizeNobb AndAlso Not String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo) Then
                    ArtNo = "NOBB:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo
                ElseIf mPurchaseOrder.OrderLines(mCurrentLine).SizeColorID > 0 AndAlso mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.EanNoString <> String.Empty Then
                    ArtNo = "GTIN:" & mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.EanNoString
                ElseIf mPurchaseOrder.OrderLines(mCurrentLine).Article.FirstEanNo <> String.Empty Then
                    ArtNo = "GTIN:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.FirstEanNo
                ElseIf mPurchaseOrder.OrderLines(mCurrentLine).Article.ProducerArticleNo <> String.Empty Then
                    ArtNo = "Prod:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.ProducerArticleNo
                ElseIf Not String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo) Then
                    ArtNo = "NOBB:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo
                Else
                    ArtNo = "Item:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.ArticleNo
                End If
            End If
            If ArtNo <> String.Empty Then e.Graphics.DrawString(ArtNo, StdFont, Brushes.Black, 30, Y)
            e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(DescriptionPosX, Y, TextLength.Width, TextLength.Height))
            e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Count.ToString("0.##", Culture), StdFont, Brushes.Black, New RectangleF(CountPosX, Y, CountWidth, 20), Right)
            If UnitWidth > 0 Then e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Article.Unit.Name, StdFont, Brushes.Black, New RectangleF(UnitPosX, Y, UnitWidth, 20))
            If mSetupPrinting.PurchaseOrderShowPrices AndAlso Not mdoNotPrintPrices Then
                ' A line is shown in the supplier's currency when the supplier has a mailing
                ' country, the article belongs to this supplier, and the article has a currency
                ' and a non-zero currency purchase price. The currency code then replaces the net
                ' amount, and mCurrencyPrinted suppresses the order total.
                If mPurchaseOrder.Supplier.MailingCountry.ID > 0 AndAlso mPurchaseOrder.OrderLines(mCurrentLine).Article.Supplier.ID = mPurchaseOrder.Supplier.ID AndAlso mPurchaseOrder.OrderLines(mCurrentLine).Article.Currency.ID > 0 AndAlso mPurchaseOrder.OrderLines(mCurrentLine).Article.CurrencyPurchasePrice <> 0 Then
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Article.CurrencyPurchasePrice.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(PricePosX, Y, PriceWidth, 20), Right)
                    ' The empty third section of the format prints a zero discount as nothing.
                    If DiscountWidth > 0 Then e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Discount.ToString("0.##'%';-0.##'%';''", Culture), StdFont, Brushes.Black, New RectangleF(DiscountPosX, Y, DiscountWidth, 20), Right)
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Article.Currency.ISO, StdFont, Brushes.Black, New RectangleF(AmountPosX, Y, AmountWidth, 20))
                    mCurrencyPrinted = True
                Else
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Price.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(PricePosX, Y, PriceWidth, 20), Right)
                    If DiscountWidth > 0 Then e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Discount.ToString("0.##'%';-0.##'%';''", Culture), StdFont, Brushes.Black, New RectangleF(DiscountPosX, Y, DiscountWidth, 20), Right)
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).NetAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(AmountPosX, Y, AmountWidth, 20), Right)
                End If
            End If

            ' The info text is drawn under the description column, below the wrapped description,
            ' and is banded the same way as its line.
            Y = Y + TextLength.Height
            If mPurchaseOrder.OrderLines(mCurrentLine).Info <> String.Empty Then
                If mCurrentLine Mod 2 <> 0 Then e.Graphics.FillRectangle(Brushes.Gainsboro, 20, Y, Bredde - 40, InfoSize.Height)
                e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Info, SmlFont, Brushes.Black, New RectangleF(New PointF(30 + ArticleNoWidth + 10, Y), InfoSize))
                Y = Y + InfoSize.Height
            End If
            mCurrentLine += 1
        Loop

        ' The total is printed only when prices are shown and no line used a foreign currency. If
        ' it does not fit, the next page repeats the header and an empty table (all lines are
        ' done) and then prints the total.
        If mSetupPrinting.PurchaseOrderShowPrices AndAlso Not mdoNotPrintPrices AndAlso Not mCurrencyPrinted Then
            If Y + BldFont.GetHeight(e.Graphics) + 4 > Hoyde Then
                e.HasMorePages = True
                Exit Sub
            End If
            ' The total is right-aligned under the amount column, with a single rule above and a
            ' double rule below, each as wide as the total's text.
            Dim I2 As Single = e.Graphics.MeasureString(mPurchaseOrder.NetAmount.ToString("n", Culture), BldFont).Width
            e.Graphics.DrawLine(Pens.Black, AmountPosX + AmountWidth - I2, Y, AmountWidth + AmountPosX, Y)
            Y = Y + 1
            e.Graphics.DrawString(mPurchaseOrder.NetAmount.ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(AmountPosX + AmountWidth - I2, Y, I2, BldFont.GetHeight(e.Graphics)), Right)
            Y += BldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, AmountPosX + AmountWidth - I2, Y, AmountWidth + AmountPosX, Y)
            Y = Y + 2
            e.Graphics.DrawLine(Pens.Black, AmountPosX + AmountWidth - I2, Y, AmountWidth + AmountPosX, Y)
            Y = Y + 1
        End If

        'Skriver ut evt. bestillingstekst nederst
        Dim Lines() As String = Split(Tools.ReplaceFieldAndDateCodes(mSetupPrinting.PurchaseOrderText, mPurchaseOrder, mPurchaseOrder.OrderDate), vbCrLf)
        ' If the text does not fit, another page is requested and the text is printed there.
        ' Otherwise HasMorePages stays False from earlier in this method and the job ends. The
        ' text block is anchored relative to Hoyde rather than directly after the last line.
        If Y + (Lines.Length * SmlFont.Height) + 30 > Hoyde Then
            e.HasMorePages = True
        Else
            Y = Hoyde - (Lines.Length * LrgFont.Height) - 30
            For Each LineText As String In Lines
                e.Graphics.DrawString(LineText, SmlFont, Brushes.Black, New RectangleF(20, Y, Bredde - 20, SmlFont.Height))
                Y = Y + SmlFont.Height
            Next
        End If
    End Sub

    ''' <summary>
    ''' Joins the two parts with an underscore only when both are non-blank after trimming.
    ''' Otherwise it returns the trimmed concatenation. Examples: ("Shop","North") gives
    ''' "Shop_North"; ("Shop"," ") gives "Shop". It is used in the attachment names.
    ''' </summary>
    Private Function DivideByUnderscore(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then Return value1 & "_" & value2
        Return Trim(value1) & Trim(value2)
    End Function

End Class
