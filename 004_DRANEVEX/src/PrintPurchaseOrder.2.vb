' Renders a purchase order onto A4 portrait pages and either sends them to a printer or mails them
' to the supplier as a PDF, with an optional XML file. Print and MailPurchaseOrder each reset the
' shared paging state, pick a culture and document name from the supplier's layout, and attach the
' page handler before calling PrintDocument.Print. OnBeginPrint runs once before the first page
' and forces the paper to A4 portrait. Purchaseorder_PrintPage is then called once per page and
' resumes at mCurrentLine, ending a page early whenever the next order line, the totals or the
' footer text would not fit. The mail path captures the pages through a PreviewPrintController and
' redraws each page image into a C1PdfDocument before handing the files to SimpleMapi.
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports C1.C1Pdf
Imports PELLANOR

Public Class PrintPurchaseOrder

    'Instance variables
    Private mPurchaseOrder As PurchaseOrder
    Private mSetup As Setup
    Private mSetupPrinting As SetupPrinting
    ''' <summary>
    ''' Company logo taken from Setup on each Print or Mail call; when it is Nothing, the page
    ''' header shows the company name as text instead.
    ''' </summary>
    Private mImage As System.Drawing.Image
    ''' <summary>
    ''' Index of the next order line to draw. It survives between PrintPage calls, so each new page
    ''' starts with the first line that did not fit on the previous one.
    ''' </summary>
    Private mCurrentLine As Integer
    ''' <summary>
    ''' Incremented at the start of every page and printed as the page number. Both entry points
    ''' reset it to zero.
    ''' </summary>
    Private mPageCount As Integer
    Private mdoNotPrintPrices As Boolean
    ''' <summary>
    ''' Set once any line has shown a price in the article's own currency. From then on the order
    ''' total is not printed, because the lines no longer share one currency.
    ''' </summary>
    Private mCurrencyPrinted As Boolean
    Private WithEvents mPrintDocument As PrintDocument

    'Fonts
    Private StdFont, BldFont, LrgFont, SmlFont, FrmFont, FrmBldFont, LrgBldFont, ExLFont As Font

    'Formats
    Private Right, Center As StringFormat

    'Culture
    Private Culture As Globalization.CultureInfo

    ''' <summary>
    ''' Stored on the supplier record. Norwegian and Internal both print with the Norwegian culture.
    ''' Internal also prints the article's own number instead of the supplier's number.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum PurchaseOrderLayout
        Norwegian = 0
        English = 1
        Internal = 2
    End Enum

    ''' <summary>
    ''' Must be set before Print or MailPurchaseOrder, because both read the supplier from it
    ''' straight away.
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
    ''' When a requested family is missing, GDI+ substitutes another family, so comparing Font.Name
    ''' with "Calibri" detects the fallback case.
    ''' </summary>
    Public Sub New()
        StdFont = New Font("Calibri", 11, FontStyle.Regular)
        If StdFont.Name <> "Calibri" Then
            StdFont = New Font("Arial", 10, FontStyle.Regular)
        End If

        BldFont = New Font("Calibri", 11, FontStyle.Bold)
        If BldFont.Name <> "Calibri" Then
            BldFont = New Font("Arial", 10, FontStyle.Bold)
        End If

        LrgFont = New Font("Calibri", 13, FontStyle.Regular)
        If LrgFont.Name <> "Calibri" Then
            LrgFont = New Font("Arial", 12, FontStyle.Regular)
        End If

        ExLFont = New Font("Calibri", 15, FontStyle.Regular)
        If ExLFont.Name <> "Calibri" Then
            ExLFont = New Font("Arial", 14, FontStyle.Regular)
        End If

        LrgBldFont = New Font("Calibri", 13, FontStyle.Bold)
        If LrgBldFont.Name <> "Calibri" Then
            LrgBldFont = New Font("Arial", 12, FontStyle.Bold)
        End If

        SmlFont = New Font("Calibri", 9, FontStyle.Regular)
        If SmlFont.Name <> "Calibri" Then
            SmlFont = New Font("Arial", 8, FontStyle.Regular)
        End If

        FrmFont = New Font("Calibri", 7.5, FontStyle.Regular)
        If FrmFont.Name <> "Calibri" Then
            FrmFont = New Font("Arial", 6.5, FontStyle.Regular)
        End If

        FrmBldFont = New Font("Calibri", 7.5, FontStyle.Bold)
        If FrmBldFont.Name <> "Calibri" Then
            FrmBldFont = New Font("Arial", 6.5, FontStyle.Bold)
        End If


        'Initialize formats
        Right = New StringFormat()
        ' Right-aligns numbers inside their column rectangles, so amounts of different lengths
        ' line up on their last digit.
        Right.Alignment = StringAlignment.Far
        Right.FormatFlags = 0

        Center = New StringFormat()
        ' Used for the centred company footer lines at the bottom of each page.
        Center.Alignment = StringAlignment.Center
        Center.FormatFlags = 0
    End Sub

    ''' <summary>
    ''' Prints to the named printer, or to the system default when the name is empty. Throws a
    ''' WarningException carrying the printer name when the printer settings are not valid.
    ''' </summary>
    Public Sub Print(Printer As String, Optional doNotPrintPrices As Boolean = False)
        mPrintDocument = New PrintDocument()
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint

        mSetup = New Setup()
        mSetupPrinting = New SetupPrinting()
        mImage = mSetup.Logo
        ' Paging state must be reset for every print job, because the page handler only ever moves
        ' these fields forward.
        mCurrentLine = 0
        mPageCount = 0
        mdoNotPrintPrices = doNotPrintPrices
        mCurrencyPrinted = False
        If Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = Printer
        End If
        If mPrintDocument.PrinterSettings.IsValid = False Then
            Throw New WarningException("Skriveren er ugyldig. " & mPrintDocument.PrinterSettings.PrinterName)
        End If

        ' Both cases attach the same page handler. They differ only in document name and culture,
        ' and the culture drives the resource labels and the date and number formats.
        Select Case mPurchaseOrder.Supplier.PurchaseOrderLayout
            Case PurchaseOrderLayout.Norwegian, PurchaseOrderLayout.Internal
                mPrintDocument.DocumentName = "Bestilling"
                ' LCID 1044 is the Norwegian (Bokmål) culture.
                Culture = Globalization.CultureInfo.GetCultureInfo(1044)
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
            Case PurchaseOrderLayout.English
                mPrintDocument.DocumentName = "Purchase order"
                ' GetCultureInfo returns a read-only culture, so it is cloned before its date
                ' format is swapped for a writable invariant copy. The short date pattern then
                ' prints order and delivery dates as year-month-day.
                Culture = Globalization.CultureInfo.GetCultureInfo("en-GB").Clone()
                Culture.DateTimeFormat = System.Globalization.DateTimeFormatInfo.InvariantInfo.Clone()
                Culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
        End Select
        mPrintDocument.Print()
    End Sub

    ''' <summary>
    ''' Renders the pages into memory instead of on paper, turns each page image into a PDF page,
    ''' optionally writes an XML copy of the order, and opens a mail to the supplier's email
    ''' address. The printer only supplies page metrics. An invalid name falls back to the Setup
    ''' printer and then to a cleared name.
    ''' </summary>
    Public Sub MailPurchaseOrder(Printer As String, Optional doNotPrintPrices As Boolean = False)
        Dim efn As String
        Dim xmlfile As String

        mPrintDocument = New PrintDocument()
        AddHandler mPrintDocument.BeginPrint, AddressOf OnBeginPrint
        mSetup = New Setup()
        mSetupPrinting = New SetupPrinting()
        mImage = mSetup.Logo
        mCurrentLine = 0
        mPageCount = 0
        mdoNotPrintPrices = doNotPrintPrices
        mCurrencyPrinted = False

        ' The English layout uses fixed subject and body text. All other layouts take them from
        ' SetupPrinting templates. DocumentName later doubles as the mail subject and as the XML
        ' attachment's base name.
        Select Case mPurchaseOrder.Supplier.PurchaseOrderLayout
            Case PurchaseOrderLayout.English
                Culture = Globalization.CultureInfo.GetCultureInfo("en-GB").Clone()
                Culture.DateTimeFormat = System.Globalization.DateTimeFormatInfo.InvariantInfo.Clone()
                Culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
                mPrintDocument.DocumentName = "Purchase order"
                efn = "Purchase order document is attached."
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
            Case Else
                Culture = Globalization.CultureInfo.GetCultureInfo(1044)
                mPrintDocument.DocumentName = mSetupPrinting.GetEmailPurchaseSubject(mSetup, mPurchaseOrder)
                efn = mSetupPrinting.GetEmailPurchaseText(mSetup, mPurchaseOrder)
                AddHandler mPrintDocument.PrintPage, AddressOf Purchaseorder_PrintPage
        End Select

        ' Progress window shown while the pages and files are generated. It is unloaded before the
        ' mail dialog appears.
        Dim status As New JSWC.Status("Genererer bestilling for sending pr mail")
        ' PreviewPrintController keeps every page as an image instead of sending it to the device.
        ' Its IsPreview flag also makes PrintPage shift its drawing by the hard margins.
        Dim pc As Printing.PreviewPrintController = New PreviewPrintController
        mPrintDocument.PrintController = pc
        If Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = Printer
        End If
        ' Fallback chain: the given printer, then the printer configured in Setup, and as a last
        ' resort a cleared printer name.
        If mPrintDocument.PrinterSettings.IsValid = False Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            If mPrintDocument.PrinterSettings.IsValid = False Then
                mPrintDocument.PrinterSettings.PrinterName = Nothing
            End If
        End If
        mPrintDocument.Print()

        ' Convert .pdf files
        Dim filename As String = Path.GetTempFileName()


        ' One entry per rendered page, in print order.
        Dim previews As Printing.PreviewPageInfo() = pc.GetPreviewPageInfo
        If previews.Length > 0 Then
            ' The PDF page size and orientation come from the document's page settings, which
            ' OnBeginPrint has already forced to A4 portrait.
            Dim pdf As C1PdfDocument = New C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdf.FontType = FontTypeEnum.Embedded
            ' A new C1PdfDocument already has its first page, so page 0 is drawn directly. Every
            ' later page calls NewPage first. Each image is stretched over the whole PDF page
            ' rectangle.
            pdf.DrawImage(previews(0).Image,
                            pdf.PageRectangle)
            For i As Integer = 1 To previews.Length - 1
                pdf.NewPage()
                pdf.DrawImage(previews(i).Image,
                            pdf.PageRectangle)
            Next

            ' Save to disk
            pdf.Save(filename)
        End If

        ' The PDF name joins the company names and the order number. For example, Name "North",
        ' Name2 "Store" and ID 57 give "Bestilling_North_Store_57.pdf".
        Dim attachments(0) As SimpleMapi.FileInfo
        attachments(0).FileName = "Bestilling_" & DivideByUnderscore(mSetup.Name, mSetup.Name2) & "_" & mPurchaseOrder.ID & ".pdf"
        attachments(0).PathName = filename

        'XML
        If mPurchaseOrder.Supplier.AttachXML Then
            xmlfile = Path.GetTempFileName()
            Dim xmlFW As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(xmlfile, Nothing)
            xmlFW.WriteStartDocument()
            xmlFW.WriteComment("GaldeRel Xml")


            xmlFW.WriteStartElement("PurchaseOrders")
            xmlFW.WriteStartElement("Order")
            ' The Customer block describes this company from Setup, plus the customer number the
            ' supplier has assigned to it.
            xmlFW.WriteStartElement("Customer")
            xmlFW.WriteElementString("CustomerNo", mPurchaseOrder.Supplier.CustomerNo)
            xmlFW.WriteElementString("Name", mSetup.Name)
            xmlFW.WriteElementString("MailingAddress", mSetup.MailingAddress)
            xmlFW.WriteElementString("MailingZip", mSetup.MailingZip)
            xmlFW.WriteElementString("MailingCity", mSetup.MailingCity)
            xmlFW.WriteElementString("CompanyNo", mSetup.CompanyNo)
            xmlFW.WriteElementString("Telephone", mSetup.Telephone)
            xmlFW.WriteElementString("Telefax", mSetup.Telefax)
            xmlFW.WriteElementString("Email", mSetup.DefaultEmail)
            xmlFW.WriteEndElement()
            xmlFW.WriteElementString("OrderNo", mPurchaseOrder.ID)
            ' Dates and numbers are converted to text implicitly here, so they follow the thread's
            ' current culture rather than the Culture field.
            xmlFW.WriteElementString("OrderDate", mPurchaseOrder.OrderDate)
            xmlFW.WriteElementString("OurRef", mPurchaseOrder.Employee.Name)
            xmlFW.WriteElementString("Reference", mPurchaseOrder.Reference)
            xmlFW.WriteElementString("DeliveryDate", mPurchaseOrder.DeliveryDate)
            xmlFW.WriteStartElement("OrderLines")

            For Each orderline As DRANEVEX.PurchaseOrderLine In mPurchaseOrder.OrderLines
                xmlFW.WriteStartElement("OrderLine")
                ' For a size/colour variant, the variant's EAN and supplier article number are
                ' preferred, and the article's own values are used when the variant has none.
                If orderline.SizeColorID > 0 Then
                    Dim tmpSizeColor As DRANEVEX.SizeColor = New DRANEVEX.SizeColor(orderline.SizeColorID)
                    If tmpSizeColor.EanNoString <> String.Empty Then
                        xmlFW.WriteElementString("EanCode", tmpSizeColor.EanNoString)
                    Else
                        xmlFW.WriteElementString("EanCode", orderline.Article.FirstEanNo)
                    End If
                    xmlFW.WriteElementString("SizeColor", tmpSizeColor.ToString)
                    If String.IsNullOrEmpty(tmpSizeColor.SupplierArtNo) Then
                        xmlFW.WriteElementString("SupplierArtNo", orderline.Article.SupplierArticleNo)
                    Else
                        xmlFW.WriteElementString("SupplierArtNo", tmpSizeColor.SupplierArtNo)
                    End If
                Else
                    xmlFW.WriteElementString("EanCode", orderline.Article.FirstEanNo)
                    xmlFW.WriteElementString("SupplierArtNo", orderline.Article.SupplierArticleNo)
                End If
                xmlFW.WriteElementString("Description", orderline.Description)
                xmlFW.WriteElementString("ArticleNo", orderline.ArticleNo)
                xmlFW.WriteElementString("Count", orderline.Count)
                xmlFW.WriteElementString("Price", orderline.Price)
                xmlFW.WriteElementString("Discount", orderline.Discount)
                xmlFW.WriteElementString("Info", orderline.Info)
                xmlFW.WriteEndElement()
            Next
            ' The three closing calls end OrderLines, Order and PurchaseOrders, in that order.
            xmlFW.WriteEndElement()
            xmlFW.WriteEndElement()
            xmlFW.WriteEndElement()
            xmlFW.WriteEndDocument()
            xmlFW.Close()

            ' Grows the array to two entries and keeps the PDF entry in slot 0.
            ReDim Preserve attachments(1)
            attachments(1).FileName = mPrintDocument.DocumentName & "_" & DivideByUnderscore(mSetup.Name, mSetup.Name2) & "_" & mPurchaseOrder.ID & ".xml"
            attachments(1).PathName = xmlfile
        End If

        status.Unload()

        ' SendMail returns False on failure or cancellation. Every error text except the one
        ' compared here is shown in a message box.
        If SimpleMapi.SendMail(mPurchaseOrder.Supplier.Email, String.Empty, mPrintDocument.DocumentName, efn, attachments) = False Then
            If SimpleMapi.Error <> "Bruker avbrøt sending" Then
                MsgBox(SimpleMapi.Error)
            End If
        End If

        ' The PDF temp file is removed after the mail call returns.
        FileIO.FileSystem.DeleteFile(filename)
    End Sub

    ''' <summary>
    ''' Runs once before the first page. The layout coordinates assume A4 portrait, so the printer's
    ''' own A4 entry is tried first to keep its native paper definition. Failing that, a custom 827
    ''' × 1169 hundredths-of-an-inch size is used, and landscape is switched off.
    ''' </summary>
    Private Sub OnBeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs)
        Dim printDocument As System.Drawing.Printing.PrintDocument = CType(sender, System.Drawing.Printing.PrintDocument)
        If (printDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4) Then
            For Each ps As PaperSize In printDocument.PrinterSettings.PaperSizes
                If (ps.Kind = PaperKind.A4) Then
                    printDocument.DefaultPageSettings.PaperSize = ps
                    Exit For
                End If
            Next
        End If
        If (printDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4) Then
            printDocument.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169) ' A4 in 1/100 inches
            printDocument.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
        End If
        If (printDocument.DefaultPageSettings.Landscape = True) Then
            printDocument.DefaultPageSettings.Landscape = False
        End If
    End Sub

    ''' <summary>
    ''' Each call draws the header, the company footer, the supplier and order blocks, the column
    ''' headings, and as many order lines as fit, starting at mCurrentLine. When a line, the totals
    ''' or the footer text will not fit, it sets HasMorePages and returns, and PrintDocument calls
    ''' it again for the next page.
    ''' </summary>
    Private Sub Purchaseorder_PrintPage(sender As Object, e As Printing.PrintPageEventArgs)
        Dim document As PrintDocument = CType(sender, PrintDocument)

        ' A printer's Graphics origin sits at the printable area, but a preview's origin sits at
        ' the paper corner. Shifting by the hard margins keeps both outputs laid out the same way.
        If document.PrintController.IsPreview Then
            e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
        End If

        Dim x, y, i As Integer
        Dim lPageHeight As Single = e.PageSettings.PrintableArea.Height
        Dim lPageWidth As Single = e.PageSettings.PrintableArea.Width
        ' Page number printed in the table header; it counts up across calls within one job.
        mPageCount += 1

        y = 15

        If mImage Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, LrgFont, Brushes.Black, 50, y)
            y += LrgFont.GetHeight(e.Graphics)
        Else
            ' Keeps the logo's aspect ratio with an 80-unit box and a 260-unit cap. For a 400 ×
            ' 100 logo: height = 80 × 400 / 100 = 320, which exceeds 260, so height becomes 260
            ' and width becomes 260 × 100 / 400 = 65. The image is drawn 260 wide and 65 high.
            Dim width As Integer = 80
            Dim height As Integer = CInt(width * mImage.Width / mImage.Height)
            If height > 260 Then
                height = 260
                width = CInt(height * mImage.Height / mImage.Width)
            End If
            x = 15
            e.Graphics.DrawImage(mImage, New RectangleF(x, y, height, width))
        End If

        ' The company footer is anchored to the bottom: room for one bold and two regular footer
        ' lines, with a rule above them.
        y = CInt(lPageHeight - FrmBldFont.GetHeight(e.Graphics) - FrmFont.GetHeight(e.Graphics) * 2)
        i = y
        e.Graphics.DrawLine(Pens.Black, 0, i, lPageWidth, i)
        e.Graphics.DrawString(mSetup.Name, FrmBldFont, Brushes.Black, New RectangleF(0, i, lPageWidth, FrmBldFont.GetHeight(e.Graphics)), Center)
        i += FrmBldFont.GetHeight(e.Graphics)

        ' First footer line: mailing address, then an optional visiting address, phone and fax,
        ' each with a label localized through Culture and joined by " - ".
        Dim addressInfo As String = mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity
        If mSetup.VisitingAddress <> String.Empty Then
            addressInfo += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", Culture) & ": " & mSetup.VisitingAddress & ", " & mSetup.VisitingZip & " " & mSetup.VisitingCity
        End If
        If mSetup.Telephone <> String.Empty Then
            addressInfo += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", Culture) & ": " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            addressInfo += " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ": " & mSetup.Telefax
        End If
        e.Graphics.DrawString(addressInfo, FrmFont, Brushes.Black, New RectangleF(0, i, lPageWidth, i), Center)
        i += FrmFont.GetHeight(e.Graphics)
        ' Second footer line. The " - " separator is only added when something already precedes
        ' it, so blank fields leave no stray dashes. The Nothing branch concatenates as an empty
        ' string.
        Dim emailInfo As String = String.Empty
        If mSetup.CompanyEmail <> String.Empty Then
            emailInfo = emailInfo & mSetup.CompanyEmail
        End If
        If mSetup.CompanyWeb <> String.Empty Then
            emailInfo = emailInfo & If(String.IsNullOrEmpty(emailInfo), Nothing, " - ") & mSetup.CompanyWeb
        End If
        If mSetup.CompanyNo <> String.Empty Then
            emailInfo = emailInfo & If(String.IsNullOrEmpty(emailInfo), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", Culture) & ": " & mSetup.CompanyNo
        End If
        If mSetup.IBAN <> String.Empty Then
            emailInfo = emailInfo & If(String.IsNullOrEmpty(emailInfo), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", Culture) & ": " & mSetup.IBAN
        End If
        If mSetup.BIC <> String.Empty Then
            emailInfo = emailInfo & If(String.IsNullOrEmpty(emailInfo), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", Culture) & ": " & mSetup.BIC
        End If
        e.Graphics.DrawString(emailInfo, FrmFont, Brushes.Black, New RectangleF(0, i, lPageWidth, i), Center)

        ' From here on, lPageHeight is the lowest y the table and footer text may use: two units
        ' above the footer rule.
        lPageHeight = y - 2

        ' Supplier address block at the left. Its bottom plus 5 is kept in i so the table can
        ' start below it.
        y = 100
        e.Graphics.DrawString(mPurchaseOrder.Supplier.Name, StdFont, Brushes.Black, 50, y)
        y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mPurchaseOrder.Supplier.MailingAddress, StdFont, Brushes.Black, 50, y)
        y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mPurchaseOrder.Supplier.MailingZip & "  " & mPurchaseOrder.Supplier.MailingCity, StdFont, Brushes.Black, 50, y)
        y += StdFont.GetHeight(e.Graphics) + 5
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", Culture) & ":" & mPurchaseOrder.Supplier.Telefax, StdFont, Brushes.Black, 50, y)
        y += StdFont.GetHeight(e.Graphics)

        i = y + 5

        ' Order details block at the top right: labels at 350 and values at 250 in from the right
        ' edge. Dates use the "d" pattern of Culture.
        y = 30
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PurchaseOrder", Culture) & " " & mPurchaseOrder.ID, ExLFont, Brushes.Black, lPageWidth - 350, y)
        y += ExLFont.GetHeight(e.Graphics) + 5
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", Culture), StdFont, Brushes.Black, lPageWidth - 350, y)
        e.Graphics.DrawString(mPurchaseOrder.OrderDate.ToString("d", Culture), StdFont, Brushes.Black, lPageWidth - 250, y)
        y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", Culture), StdFont, Brushes.Black, lPageWidth - 350, y)
        e.Graphics.DrawString(mPurchaseOrder.Employee.Name, StdFont, Brushes.Black, lPageWidth - 250, y)
        y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Reference", Culture), BldFont, Brushes.Black, lPageWidth - 350, y)
        e.Graphics.DrawString(mPurchaseOrder.Reference, StdFont, Brushes.Black, lPageWidth - 250, y)
        y += StdFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Delivery", Culture), BldFont, Brushes.Black, lPageWidth - 350, y)
        e.Graphics.DrawString(mPurchaseOrder.DeliveryDate.ToString("d", Culture), StdFont, Brushes.Black, lPageWidth - 250, y)
        y += StdFont.GetHeight(e.Graphics)
        If Not String.IsNullOrWhiteSpace(mPurchaseOrder.Supplier.CustomerNo) Then
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CustomerNo", Culture), BldFont, Brushes.Black, lPageWidth - 350, y)
            e.Graphics.DrawString(mPurchaseOrder.Supplier.CustomerNo, StdFont, Brushes.Black, lPageWidth - 250, y)
            y += StdFont.GetHeight(e.Graphics)
        End If

        ' The table starts below whichever of the two header blocks ends lower.
        y += 5
        If y < i Then
            y = i
        End If

        ' Calculate totals
        Dim mTotalLines As Decimal = Nothing
        For cnt As Integer = 0 To mPurchaseOrder.OrderLines.Count - 1
            mTotalLines += mPurchaseOrder.OrderLines(cnt).Count
        Next

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("TotalLines", Culture) & ": " & mPurchaseOrder.OrderLines.Count & "/" & mTotalLines.ToString("0.##", Culture), SmlFont, Brushes.Black, lPageWidth - 500, y)
        ' Page number right-aligned in a 100-wide box ending 40 units from the right edge.
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", Culture) & " " & mPageCount, SmlFont, Brushes.Black, New RectangleF(lPageWidth - 140, y, 100, SmlFont.Height), Right)
        y += SmlFont.GetHeight(e.Graphics)
        ' Frame, 25 units high, around the column headings.
        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(20, y, lPageWidth - 40, 25))
        y += 5

        ' The article column is at least as wide as its heading and widens to the longest article
        ' number measured below.
        Dim wide2 As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont).Width

        Dim wideCount As Single
        Dim wideUnit As Single
        Dim widePrice As Single
        Dim wideDiscount As Single
        Dim wideNetAmount As Single


        ' Column widths are measured only over the lines that could fit on this page, assuming one
        ' text line each, so widths can differ between pages. For example, with 600 units left and
        ' an 18-unit line, the upper bound is mCurrentLine + 33.
        For index As Integer = mCurrentLine To CInt(mCurrentLine + (lPageHeight - y) / StdFont.GetHeight(e.Graphics))
            If index >= mPurchaseOrder.OrderLines.Count Then
                Exit For
            End If
            ' Internal layout shows this company's article number. Otherwise the supplier's number
            ' is shown only when the article belongs to this order's supplier, with the variant's
            ' number preferred. This block must match the drawing loop so the measured width fits
            ' the printed text.
            Dim supplierArticleNo As String = String.Empty
            If mPurchaseOrder.Supplier.PurchaseOrderLayout = PurchaseOrderLayout.Internal Then
                supplierArticleNo = mPurchaseOrder.OrderLines(index).Article.ArticleNo
            Else
                If mPurchaseOrder.OrderLines(index).Article.Supplier.ID = mPurchaseOrder.Supplier.ID Then
                    If mPurchaseOrder.OrderLines(index).SizeColorID > 0 AndAlso
                            String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(index).SizeColor.SupplierArtNo) = False Then
                        supplierArticleNo = mPurchaseOrder.OrderLines(index).SizeColor.SupplierArtNo
                    Else
                        supplierArticleNo = mPurchaseOrder.OrderLines(index).Article.SupplierArticleNo
                    End If
                End If
            End If
            ' With no supplier number, the fallbacks in order are: NOBB (if prioritised), variant
            ' GTIN, article GTIN, producer number, NOBB, and finally the own item number. Each has
            ' a prefix naming its kind.
            If String.IsNullOrWhiteSpace(supplierArticleNo) Then
                If mSetupPrinting.PrioritizeNobb = True AndAlso
                        String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(index).Article.NobbNo) = False Then
                    supplierArticleNo = "NOBB:" & mPurchaseOrder.OrderLines(index).Article.NobbNo
                ElseIf mPurchaseOrder.OrderLines(index).SizeColorID > 0 AndAlso mPurchaseOrder.OrderLines(index).SizeColor.EanNoString <> String.Empty Then
                    supplierArticleNo = "GTIN:" & mPurchaseOrder.OrderLines(index).SizeColor.EanNoString
                ElseIf mPurchaseOrder.OrderLines(index).Article.FirstEanNo <> String.Empty Then
                    supplierArticleNo = "GTIN:" & mPurchaseOrder.OrderLines(index).Article.FirstEanNo
                ElseIf mPurchaseOrder.OrderLines(index).Article.ProducerArticleNo <> String.Empty Then
                    supplierArticleNo = "Prod:" & mPurchaseOrder.OrderLines(index).Article.ProducerArticleNo
                ElseIf String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(index).Article.NobbNo) = False Then
                    supplierArticleNo = "NOBB:" & mPurchaseOrder.OrderLines(index).Article.NobbNo
                Else
                    supplierArticleNo = "Item:" & mPurchaseOrder.OrderLines(index).Article.ArticleNo
                End If
            End If

            Dim test As Single = e.Graphics.MeasureString(supplierArticleNo, StdFont).Width
            If test > wide2 Then
                wide2 = test
            End If

            test = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(index).Count.ToString("0.##"), StdFont).Width
            If test > wideCount Then
                wideCount = test
            End If

            test = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(index).Article.Unit.Name, StdFont).Width
            If test > wideUnit Then
                wideUnit = test
            End If

            test = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(index).Price.ToString("n"), StdFont).Width
            If test > widePrice Then
                widePrice = test
            End If

            ' Only non-zero discounts are measured. wideDiscount therefore stays 0 when no line on
            ' the page has a discount, and the discount column is left out. The format turns 12.5
            ' into "12.5%" and -5 into "-5%".
            If mPurchaseOrder.OrderLines(index).Discount <> 0 Then
                test = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(index).Discount.ToString("0.##'%';-0.##'%';"), StdFont).Width
                If test > wideDiscount Then
                    wideDiscount = test
                End If
            End If

            test = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(index).NetAmount.ToString("n"), StdFont).Width
            If test > wideNetAmount Then
                wideNetAmount = test
            End If
        Next

        ' A heading widens its column only when that column has content, so an empty column stays
        ' at zero width.
        If wideCount > 0 Then
            Dim test As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont).Width
            If test > wideCount Then
                wideCount = test
            End If
        End If

        If widePrice > 0 Then
            Dim test As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont).Width
            If test > widePrice Then
                widePrice = test
            End If
        End If

        If wideDiscount > 0 Then
            Dim test As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont).Width
            If test > wideDiscount Then
                wideDiscount = test
            End If
        End If

        If wideNetAmount > 0 Then
            Dim test As Single = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont).Width
            If test > wideNetAmount Then
                wideNetAmount = test
            End If
        End If


        ' The description column starts 10 units after the article column, which begins at x = 30.
        Dim X_PCS2 As Single = 30 + wide2 + 10

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont, Brushes.Black, 30, y)

        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont, Brushes.Black, X_PCS2, y)

        Dim xNetAmount As Single
        Dim xDiscount As Single
        Dim xPrice As Single
        Dim xUnit As Single
        Dim xCount As Single

        ' Columns are placed right to left from 30 units inside the right edge, 10 apart, except
        ' that the count column sits directly against the unit column. For example, width 780,
        ' amount 60, no discount, price 50, unit 20 and count 30 give amount 690, price 630, unit
        ' 600 and count 570.
        If mSetupPrinting.PurchaseOrderShowPrices AndAlso mdoNotPrintPrices = False Then
            xNetAmount = (lPageWidth - 30) - wideNetAmount
            If wideDiscount > 0 Then
                xDiscount = xNetAmount - 10 - wideDiscount
            Else
                xDiscount = xNetAmount
            End If
            xPrice = xDiscount - 10 - widePrice
            xUnit = xPrice - 10 - wideUnit
            xCount = xUnit - wideCount

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(xCount, y, wideCount, 20), Right)

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture), StdFont, Brushes.Black, New RectangleF(xPrice, y, widePrice, 20), Right)
            If wideDiscount > 0 Then
                e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont, Brushes.Black, New RectangleF(xDiscount, y, wideDiscount, 20), Right)
            End If
            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture), StdFont, Brushes.Black, New RectangleF(xNetAmount, y, wideNetAmount, 20), Right)
        Else
            ' Without prices, only unit and count sit at the right edge.
            xUnit = (lPageWidth - 30) - wideUnit
            xCount = xUnit - wideCount

            e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont, Brushes.Black, New RectangleF(xCount, y, wideCount, 20), Right)
        End If

        ' Moves below the 25-unit heading frame, which started 5 units above the current y.
        y += 28

        ' Defaults to the last page. Every early exit below sets it back to True.
        e.HasMorePages = False
        While mCurrentLine < mPurchaseOrder.OrderLines.Count
            Dim infoSize As SizeF
            If mPurchaseOrder.OrderLines(mCurrentLine).Info <> String.Empty Then
                ' Info text is wrapped in the small font to a fixed width. The description is
                ' wrapped to the space between its column start and the count column.
                infoSize = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(mCurrentLine).Info, SmlFont, CInt((620 - wide2 - 10)))
            Else
                infoSize = New SizeF(0, 0)
            End If

            Dim descriptionSize As SizeF = e.Graphics.MeasureString(mPurchaseOrder.OrderLines(mCurrentLine).Description, StdFont, CInt(xCount - X_PCS2 - 10))

            ' A line is only drawn when its description and info both fit. Otherwise the page ends
            ' without advancing mCurrentLine, so the next page starts with this line.
            If y + descriptionSize.Height + infoSize.Height > lPageHeight Then
                e.HasMorePages = True
                Exit Sub
            End If
            'Art
            If (mCurrentLine Mod 2) <> 0 Then
                e.Graphics.FillRectangle(Brushes.Gainsboro, 20, y, lPageWidth - 40, descriptionSize.Height)
            End If

            Dim supplierArticleNo As String = String.Empty
            If mPurchaseOrder.Supplier.PurchaseOrderLayout = PurchaseOrderLayout.Internal Then
                supplierArticleNo = mPurchaseOrder.OrderLines(mCurrentLine).Article.ArticleNo
            Else
                If mPurchaseOrder.OrderLines(mCurrentLine).Article.Supplier.ID = mPurchaseOrder.Supplier.ID Then
                    If mPurchaseOrder.OrderLines(mCurrentLine).SizeColorID > 0 AndAlso
                            String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.SupplierArtNo) = False Then
                        supplierArticleNo = mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.SupplierArtNo
                    Else
                        supplierArticleNo = mPurchaseOrder.OrderLines(mCurrentLine).Article.SupplierArticleNo
                    End If
                End If
            End If
            If String.IsNullOrWhiteSpace(supplierArticleNo) Then
                If mSetupPrinting.PrioritizeNobb = True AndAlso
                        String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo) = False Then
                    supplierArticleNo = "NOBB:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo
                ElseIf mPurchaseOrder.OrderLines(mCurrentLine).SizeColorID > 0 AndAlso mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.EanNoString <> String.Empty Then
                    supplierArticleNo = "GTIN:" & mPurchaseOrder.OrderLines(mCurrentLine).SizeColor.EanNoString
                ElseIf mPurchaseOrder.OrderLines(mCurrentLine).Article.FirstEanNo <> String.Empty Then
                    supplierArticleNo = "GTIN:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.FirstEanNo
                ElseIf mPurchaseOrder.OrderLines(mCurrentLine).Article.ProducerArticleNo <> String.Empty Then
                    supplierArticleNo = "Prod:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.ProducerArticleNo
                ElseIf String.IsNullOrWhiteSpace(mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo) = False Then
                    supplierArticleNo = "NOBB:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.NobbNo
                Else
                    supplierArticleNo = "Item:" & mPurchaseOrder.OrderLines(mCurrentLine).Article.ArticleNo
                End If
            End If
            If supplierArticleNo <> String.Empty Then
                e.Graphics.DrawString(supplierArticleNo, StdFont, Brushes.Black, 30, y)
            End If

            e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Description, StdFont, Brushes.Black, New RectangleF(X_PCS2, y, descriptionSize.Width, descriptionSize.Height))

            e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Count.ToString("0.##", Culture), StdFont, Brushes.Black, New RectangleF(xCount, y, wideCount, 20), Right)
            If wideUnit > 0 Then
                e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Article.Unit.Name, StdFont, Brushes.Black, New RectangleF(xUnit, y, wideUnit, 20))
            End If

            If mSetupPrinting.PurchaseOrderShowPrices AndAlso mdoNotPrintPrices = False Then
                ' A line is shown in the article's own currency when the supplier has a mailing
                ' country, the article belongs to this supplier, and the article has a currency
                ' and a non-zero currency price. The ISO code then takes the amount column and the
                ' order total is suppressed.
                If (mPurchaseOrder.Supplier.MailingCountry.ID > 0) AndAlso (mPurchaseOrder.OrderLines(mCurrentLine).Article.Supplier.ID = mPurchaseOrder.Supplier.ID) AndAlso (mPurchaseOrder.OrderLines(mCurrentLine).Article.Currency.ID > 0) AndAlso (mPurchaseOrder.OrderLines(mCurrentLine).Article.CurrencyPurchasePrice <> 0) Then
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Article.CurrencyPurchasePrice.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(xPrice, y, widePrice, 20), Right)
                    If wideDiscount > 0 Then
                        ' The empty third format section prints nothing for a zero discount.
                        e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Discount.ToString("0.##'%';-0.##'%';''", Culture), StdFont, Brushes.Black, New RectangleF(xDiscount, y, wideDiscount, 20), Right)
                    End If
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Article.Currency.ISO, StdFont, Brushes.Black, New RectangleF(xNetAmount, y, wideNetAmount, 20))
                    mCurrencyPrinted = True

                Else
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Price.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(xPrice, y, widePrice, 20), Right)
                    If wideDiscount > 0 Then
                        e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Discount.ToString("0.##'%';-0.##'%';''", Culture), StdFont, Brushes.Black, New RectangleF(xDiscount, y, wideDiscount, 20), Right)
                    End If
                    e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).NetAmount.ToString("n", Culture), StdFont, Brushes.Black, New RectangleF(xNetAmount, y, wideNetAmount, 20), Right)
                End If
            End If

            y += descriptionSize.Height

            ' Info text goes under the description in the small font, with the same band shading
            ' as its line.
            If mPurchaseOrder.OrderLines(mCurrentLine).Info <> String.Empty Then

                If (mCurrentLine Mod 2) <> 0 Then
                    e.Graphics.FillRectangle(Brushes.Gainsboro, 20, y, lPageWidth - 40, infoSize.Height)
                End If

                e.Graphics.DrawString(mPurchaseOrder.OrderLines(mCurrentLine).Info, SmlFont, Brushes.Black, New RectangleF(New PointF(30 + wide2 + 10, y), infoSize))
                y += infoSize.Height
            End If

            ' Advanced only after the whole line, including its info, has been drawn.
            mCurrentLine += 1
        End While

        'Totals
        If mSetupPrinting.PurchaseOrderShowPrices AndAlso mdoNotPrintPrices = False AndAlso mCurrencyPrinted = False Then
            If y + BldFont.GetHeight(e.Graphics) + 4 > lPageHeight Then
                e.HasMorePages = True
                Exit Sub
            End If

            ' The total is right-aligned to the amount column's right edge, with a single rule
            ' above it and a double rule below, each as wide as the total text.
            Dim wide As Single = e.Graphics.MeasureString(mPurchaseOrder.NetAmount.ToString("n", Culture), BldFont).Width
            e.Graphics.DrawLine(Pens.Black, xNetAmount + wideNetAmount - wide, y, wideNetAmount + xNetAmount, y)
            y += 1
            e.Graphics.DrawString(mPurchaseOrder.NetAmount.ToString("n", Culture), BldFont, Brushes.Black, New RectangleF(xNetAmount + wideNetAmount - wide, y, wide, BldFont.GetHeight(e.Graphics)), Right)
            y += BldFont.GetHeight(e.Graphics)

            e.Graphics.DrawLine(Pens.Black, xNetAmount + wideNetAmount - wide, y, wideNetAmount + xNetAmount, y)
            y += 2
            e.Graphics.DrawLine(Pens.Black, xNetAmount + wideNetAmount - wide, y, wideNetAmount + xNetAmount, y)
            y += 1
        End If

        ' Footertext
        Dim tmp() As String = Split(Tools.ReplaceFieldAndDateCodes(mSetupPrinting.PurchaseOrderText, mPurchaseOrder, mPurchaseOrder.OrderDate), vbCrLf)
        'Check if there is enough space to print footertext
        If y + (tmp.Length * SmlFont.Height) + 30 > lPageHeight Then
            e.HasMorePages = True
            Exit Sub
        End If
        ' The footer block is anchored to the bottom of the usable area rather than placed
        ' directly after the table.
        y = lPageHeight - (tmp.Length * LrgFont.Height) - 30
        For Each oneLine As String In tmp
            e.Graphics.DrawString(oneLine, SmlFont, Brushes.Black, New RectangleF(20, y, lPageWidth - 20, SmlFont.Height))
            y += SmlFont.Height
        Next
    End Sub

    ''' <summary>
    ''' Joins the two values with an underscore only when both are non-blank; otherwise it returns
    ''' their trimmed concatenation. "North" and "Store" give "North_Store", while "North" and " "
    ''' give "North". In the joined case the values are not trimmed.
    ''' </summary>
    Private Function DivideByUnderscore(value1 As String, value2 As String) As String
        Dim returnValue As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            returnValue = value1 & "_" & value2
        Else
            returnValue = Trim(value1) & Trim(value2)
        End If
        Return returnValue
    End Function

End Class
