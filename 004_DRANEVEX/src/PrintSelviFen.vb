' Produces the day's takings report for the `SelviFen` object set through the `SelviFen`
' property. `Print` sends it to an OPOS receipt printer or to a `PrintDocument`, which goes to the
' A4 printer, the cash printer or a preview dialog. `Email` and `GetPdf` print the same document
' through a `PreviewPrintController` and turn each captured page image into a page of a C1 PDF.
' All three paths set `mZReport` and the settings objects first. Every `PrintDocument` path
' attaches `BeginPrint` so the print counters are reset before `Bong_PrintPage` draws pages.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO

Partial Public Class PrintSelviFen
    ''' <summary>
    ''' Must be set before `Email` or `GetPdf` is called, since both read its `CashSpecificationNo`
    ''' for the document name.
    ''' </summary>
    Private mSelviFen As SelviFen

    Private mSetup As Setup
    Private mSetupPrinting As SetupPrinting

    Private mPrintDocument As Printing.PrintDocument

    ''' <summary>
    ''' Counters for page drawing, reset by `BeginPrint` at the start of every print run so that a
    ''' reused document starts again from the first item.
    ''' </summary>
    Private mPageCount As Integer
    Private mCurrentPrintItem As Integer
    Private mCurrentPrintSubItem As Integer

    ''' <summary>
    ''' Taken from the argument in `Print`, and forced to True by `Email` and `GetPdf`.
    ''' </summary>
    Private mZReport As Boolean

    Private mReceiptTextCount As Integer

    Property SelviFen() As SelviFen
        Get
            Return mSelviFen
        End Get
        Set(ByVal Value As SelviFen)
            mSelviFen = Value
        End Set
    End Property

    ''' <summary>
    ''' New settings objects are built on every call, so the current saved settings apply to each
    ''' printout.
    ''' </summary>
    Sub Print(ByVal Zreport As Boolean, ByVal preview As Boolean)
        'Skriver ut bong på skriver
        mZReport = Zreport

        mSetup = New Setup
        mSetupPrinting = New SetupPrinting

        ' The OPOS path is used only when the A4 setting is off, the OPOS printer is active and no
        ' preview is wanted; for example, a preview request always goes through `PrintDocument`
        ' even with an active OPOS printer.
        If mSetupPrinting.SelviFenA4 = False AndAlso OposPrinter.IsActive AndAlso preview = False Then
            Bong_OPOS(OposPrinter.Printer)
            If mSetupPrinting.SelvifenDiscountCheck Then
                Discounts_OPOS(OposPrinter.Printer)
            End If
        Else
            mPrintDocument = New Printing.PrintDocument

            If mSetupPrinting.SelviFenA4 Then
                ' An empty configured name leaves the system default printer in place; an invalid
                ' name stops printing with a `WarningException` before any handler is attached.
                If mSetup.Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New WarningException("Skriveren " & mPrintDocument.PrinterSettings.PrinterName & " er ikke gyldig")
                End If
            Else
                If mSetup.CashPrinter <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New WarningException("Skriveren " & mPrintDocument.PrinterSettings.PrinterName & " er ikke gyldig")
                End If
            End If

            AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
            If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
                AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
            Else
                AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
            End If

            If preview Then
                Using PrintPreviewDialog = New PrintPreviewDialog

                    PrintPreviewDialog.StartPosition = FormStartPosition.CenterScreen
                    PrintPreviewDialog.Height = My.Computer.Screen.WorkingArea.Height
                    PrintPreviewDialog.Width = 900
                    PrintPreviewDialog.PrintPreviewControl.Zoom = 1

                    ' The preview is for viewing only: its print button is hidden by looking up
                    ' the dialog's toolbar and button by their control names.
                    Dim toolStrip = DirectCast(PrintPreviewDialog.Controls("ToolStrip1"), ToolStrip)
                    toolStrip.Items("PrintToolStripButton").Available = False

                    PrintPreviewDialog.Document = mPrintDocument
                    PrintPreviewDialog.ShowDialog()

                End Using
            Else
                mPrintDocument.Print()
                ' Discounts are printed as a separate job after the main report, to the same
                ' printer name.
                If mSetupPrinting.SelvifenDiscountCheck Then
                    PrintDiscounts(mPrintDocument.PrinterSettings.PrinterName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty address is passed on as is to `SendMail`.
    ''' </summary>
    Sub Email(Optional emailAddress As String = "")
        mZReport = True

        mSetup = New Setup
        mSetupPrinting = New SetupPrinting


        mPrintDocument = New Printing.PrintDocument
        mPrintDocument.DocumentName = "Z-rapport " & mSelviFen.CashSpecificationNo
        If mSetup.Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
        ' Setting the name to Nothing falls back to the default printer, so e-mailing works even
        ' without a valid configured printer.
        If Not mPrintDocument.PrinterSettings.IsValid Then
            mPrintDocument.PrinterSettings.PrinterName = Nothing
        End If

        ' Uses the printer's own A4 size if it has one; otherwise it builds one of 827 x 1169
        ' hundredths of an inch (8.27 x 11.69 in).
        If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
            For Each paperSize As PaperSize In mPrintDocument.PrinterSettings.PaperSizes
                If paperSize.Kind = PaperKind.A4 Then
                    mPrintDocument.DefaultPageSettings.PaperSize = paperSize
                    Exit For
                End If
            Next
            If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                mPrintDocument.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
                mPrintDocument.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
            End If
        End If

        AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
        AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
        ' The preview controller keeps each page as an image instead of sending it to a printer.
        Dim controller As New PreviewPrintController()
        mPrintDocument.PrintController = controller
        mPrintDocument.Print()

        ' `GetTempFileName` creates an empty file; if no page was produced, it stays empty and is
        ' still attached.
        Dim tempPdf As String = Path.GetTempFileName


        Dim Page As PreviewPageInfo()
        Page = controller.GetPreviewPageInfo()

        If Page.Length > 0 Then
            ' The PDF page takes the document's paper kind and orientation, and each page image is
            ' stretched to fill the whole PDF page.
            Dim pdfDoc As C1.C1Pdf.C1PdfDocument = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdfDoc.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            pdfDoc.DrawImage(Page(0).Image, pdfDoc.PageRectangle)

            ' A new PDF document already has its first page, so new pages are added only from the
            ' second image on.
            For pageIdx As Integer = 1 To Page.Length - 1
                pdfDoc.NewPage()
                pdfDoc.DrawImage(Page(pageIdx).Image, pdfDoc.PageRectangle)
            Next
            pdfDoc.Save(tempPdf)
        End If

        Dim item(0) As PELLANOR.SimpleMapi.FileInfo
        item(0).FileName = mPrintDocument.DocumentName & ".pdf"
        ' Characters not allowed in file names become spaces, e.g. "Z-rapport 12/3.pdf" becomes
        ' "Z-rapport 12 3.pdf".
        Dim invalidChars() As Char = Path.GetInvalidFileNameChars
        For Each invalidChar As Char In invalidChars
            item(0).FileName = item(0).FileName.Replace(invalidChar, " ")
        Next

        item(0).PathName = tempPdf

        ' A message is shown for any failure except the error text that marks the user cancelling
        ' the send.
        If Not PELLANOR.SimpleMapi.SendMail(emailAddress, String.Empty, mPrintDocument.DocumentName, "Her er utskriften...", item) Then
            If PELLANOR.SimpleMapi.Error <> "Bruker avbrøt sending" Then MsgBox(PELLANOR.SimpleMapi.Error)
        End If

        File.Delete(tempPdf)
    End Sub

    ''' <summary>
    ''' Reuses any setup objects and `PrintDocument` left by an earlier call on this instance.
    ''' Handlers are attached only when the document is created here, so repeated calls do not
    ''' register them twice; a document left by `Print` or `Email` keeps its printer and paper.
    ''' </summary>
    Function GetPdf() As C1.C1Pdf.C1PdfDocument
        mZReport = True

        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If

        If mPrintDocument Is Nothing Then
            mPrintDocument = New Printing.PrintDocument
            If mSetup.Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            If Not mPrintDocument.PrinterSettings.IsValid Then
                mPrintDocument.PrinterSettings.PrinterName = Nothing
            End If

            If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                For Each paperSize As PaperSize In mPrintDocument.PrinterSettings.PaperSizes
                    If paperSize.Kind = PaperKind.A4 Then
                        mPrintDocument.DefaultPageSettings.PaperSize = paperSize
                        Exit For
                    End If
                Next
                If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                    mPrintDocument.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
                    mPrintDocument.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
                End If
            End If

            AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
            AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
        End If

        ' The name is set on every call, because a reused document may carry a name from an
        ' earlier run.
        mPrintDocument.DocumentName = "Z-rapport " & mSelviFen.CashSpecificationNo
        Dim controller As New PreviewPrintController()
        mPrintDocument.PrintController = controller
        mPrintDocument.Print()

        Dim Page As PreviewPageInfo()
        Page = controller.GetPreviewPageInfo()

        If Page.Length > 0 Then
            Dim pdfDoc As C1.C1Pdf.C1PdfDocument = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdfDoc.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            pdfDoc.DrawImage(Page(0).Image, pdfDoc.PageRectangle)

            For pageIdx As Integer = 1 To Page.Length - 1
                pdfDoc.NewPage()
                pdfDoc.DrawImage(Page(pageIdx).Image, pdfDoc.PageRectangle)
            Next
            Return pdfDoc
        Else
            ' The caller gets Nothing when printing produced no pages.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The sub-item index starts at -1, one step before the first sub-item.
    ''' </summary>
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        mPageCount = 0
        mCurrentPrintItem = 0
        mCurrentPrintSubItem = -1
    End Sub

End Class
