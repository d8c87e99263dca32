' Produces a cash-specification report as a receipt, a paper or on-screen preview, an emailed PDF
' or an in-memory PDF. Print either sends it to the OPOS receipt printer through Bong_OPOS or
' renders it through a PrintDocument. Email and GetPdf instead render through a
' PreviewPrintController and copy each captured page image onto a C1 PDF page. All routes share
' the mSetup, mSetupPrinting, mPrintDocument and mZReport fields, and page drawing happens in
' Bong_PrintPage after BeginPrint resets its counters. SelviFen must be set before Email or
' GetPdf, which read its CashSpecificationNo.
Imports PELLANOR
Imports Microsoft.PointOfService
Imports System.ComponentModel

Partial Public Class PrintSelviFen
    Public Property SelviFen As SelviFen
        Get
            Return mSelviFen
        End Get
        Set(value As SelviFen)
            mSelviFen = value
        End Set
    End Property
    ''' <summary>
    ''' Zreport is kept in mZReport for the rendering code, and new Setup and SetupPrinting objects
    ''' are created on every call so current settings are used.
    ''' </summary>
    Public Sub Print(Zreport As Boolean, preview As Boolean)
        mZReport = Zreport
        mSetup = New Setup
        mSetupPrinting = New SetupPrinting

        ' The OPOS route is taken only when A4 is not configured, the OPOS printer is active and
        ' no preview is wanted, so a preview always goes through a PrintDocument that the dialog
        ' can display.
        If Not mSetupPrinting.SelviFenA4 AndAlso OposPrinter.IsActive AndAlso Not preview Then
            Bong_OPOS(OposPrinter.Printer)
            If mSetupPrinting.SelvifenDiscountCheck Then
                Discounts_OPOS(OposPrinter.Printer)
            End If
        Else
            mPrintDocument = New Printing.PrintDocument
            If mSetupPrinting.SelviFenA4 Then
                ' An empty name leaves the PrintDocument on the system default printer, while an
                ' invalid name raises a WarningException instead of printing.
                If mSetup.Printer <> String.Empty Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
                End If
                If Not mPrintDocument.PrinterSettings.IsValid Then
                    Throw New WarningException("Skriveren " & mPrintDocument.PrinterSettings.PrinterName & " er ikke gyldig")
                End If
            Else
                If mSetup.CashPrinter <> String.Empty Then
                    mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
                End If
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
                Using format As New PrintPreviewDialog
                    format.StartPosition = FormStartPosition.CenterScreen
                    format.Height = My.Computer.Screen.WorkingArea.Height
                    format.Width = 900
                    format.PrintPreviewControl.Zoom = 1.0
                    ' The preview toolbar and its print button are found by control name and the
                    ' button is hidden, so the preview cannot be sent to a printer from the
                    ' dialog; if those names differ, the lookup yields Nothing and this line
                    ' fails.
                    Dim ts As ToolStrip = DirectCast(format.Controls("ToolStrip1"), ToolStrip)
                    ts.Items.Item("PrintToolStripButton").Available = False
                    format.Document = mPrintDocument
                    format.ShowDialog()
                End Using
            Else
                mPrintDocument.Print()
                ' Discounts go out as a separate job after the main document, addressed to the
                ' same printer name.
                If mSetupPrinting.SelvifenDiscountCheck Then
                    PrintDiscounts(mPrintDocument.PrinterSettings.PrinterName)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Always renders as a Z-report; unlike Print, an invalid printer name falls back to the
    ''' default printer instead of throwing.
    ''' </summary>
    Public Sub Email(Optional emailAddress As String = "")
        mZReport = True
        mSetup = New Setup
        mSetupPrinting = New SetupPrinting

        mPrintDocument = New Printing.PrintDocument
        mPrintDocument.DocumentName = "Z-rapport " & mSelviFen.CashSpecificationNo
        If mSetup.Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
        End If
        If Not mPrintDocument.PrinterSettings.IsValid Then
            mPrintDocument.PrinterSettings.PrinterName = Nothing
        End If
        ' If the default paper is not A4, the printer's own A4 entry is chosen; failing that, a
        ' custom A4 size in hundredths of an inch is built and its RawKind set to A4, so the later
        ' Kind checks and the PDF constructor see A4.
        If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
            For Each item As Printing.PaperSize In mPrintDocument.PrinterSettings.PaperSizes
                If item.Kind = Printing.PaperKind.A4 Then
                    mPrintDocument.DefaultPageSettings.PaperSize = item
                    Exit For
                End If
            Next
            If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
                mPrintDocument.DefaultPageSettings.PaperSize = New Printing.PaperSize("A4", 827, 1169)
                mPrintDocument.DefaultPageSettings.PaperSize.RawKind = Printing.PaperKind.A4
            End If
        End If

        AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
        AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage

        ' The preview controller captures each page as an image instead of sending it to a
        ' printer, so Print here produces no paper.
        Dim prevController = New Printing.PreviewPrintController()
        mPrintDocument.PrintController = prevController
        mPrintDocument.Print()

        Dim filename As String = IO.Path.GetTempFileName
        Dim PageInfo = prevController.GetPreviewPageInfo
        ' With no rendered pages nothing is written to the temporary file, which is still attached
        ' below as created by GetTempFileName.
        If PageInfo.Length > 0 Then
            Dim pdf As C1.C1Pdf.C1PdfDocument = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            pdf.DrawImage(PageInfo(0).Image, pdf.PageRectangle)
            For i As Integer = 1 To PageInfo.Length - 1
                pdf.NewPage()
                pdf.DrawImage(PageInfo(i).Image, pdf.PageRectangle)
            Next
            pdf.Save(filename)
        End If

        ' The attachment is named after the document name with invalid file-name characters
        ' replaced by spaces, while its content is read from the temporary path.
        Dim files(0) As SimpleMapi.FileInfo
        files(0).FileName = mPrintDocument.DocumentName & ".pdf"
        For Each item In IO.Path.GetInvalidFileNameChars
            files(0).FileName = files(0).FileName.Replace(item, " ")
        Next
        files(0).PathName = filename
        If Not SimpleMapi.SendMail(emailAddress, String.Empty, mPrintDocument.DocumentName, "Her er utskriften...", files) Then
            ' A failure carrying the cancellation text is not shown; any other error text appears
            ' in a message box.
            If SimpleMapi.Error <> "Bruker avbrøt sending" Then
                MsgBox(SimpleMapi.Error)
            End If
        End If
        ' The temporary file is deleted after SendMail returns, whether or not sending succeeded.
        IO.File.Delete(filename)
    End Sub
    ''' <summary>
    ''' Reuses mPrintDocument when an earlier call created it, keeping that document's printer and
    ''' paper, including settings from Print; handlers are attached only when a new document is
    ''' built. Returns Nothing if no page was rendered.
    ''' </summary>
    Public Function GetPdf() As C1.C1Pdf.C1PdfDocument
        mZReport = True
        If mSetup Is Nothing Then mSetup = New Setup
        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

        If mPrintDocument Is Nothing Then
            mPrintDocument = New Printing.PrintDocument
            If mSetup.Printer <> String.Empty Then
                mPrintDocument.PrinterSettings.PrinterName = mSetup.Printer
            End If
            If Not mPrintDocument.PrinterSettings.IsValid Then
                mPrintDocument.PrinterSettings.PrinterName = Nothing
            End If
            If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
                For Each item As Printing.PaperSize In mPrintDocument.PrinterSettings.PaperSizes
                    If item.Kind = Printing.PaperKind.A4 Then
                        mPrintDocument.DefaultPageSettings.PaperSize = item
                        Exit For
                    End If
                Next
                If mPrintDocument.DefaultPageSettings.PaperSize.Kind <> Printing.PaperKind.A4 Then
                    mPrintDocument.DefaultPageSettings.PaperSize = New Printing.PaperSize("A4", 827, 1169)
                    mPrintDocument.DefaultPageSettings.PaperSize.RawKind = Printing.PaperKind.A4
                End If
            End If

            AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
            AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage

        End If

        ' The document name is set on every call because SelviFen may have changed since the
        ' document was created.
        mPrintDocument.DocumentName = "Z-rapport " & mSelviFen.CashSpecificationNo

        Dim prevController = New Printing.PreviewPrintController()
        mPrintDocument.PrintController = prevController
        mPrintDocument.Print()

        Dim PageInfo = prevController.GetPreviewPageInfo
        If PageInfo.Length > 0 Then
            Dim pdf As C1.C1Pdf.C1PdfDocument = New C1.C1Pdf.C1PdfDocument(mPrintDocument.DefaultPageSettings.PaperSize.Kind, mPrintDocument.DefaultPageSettings.Landscape)
            pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            pdf.DrawImage(PageInfo(0).Image, pdf.PageRectangle)
            For i As Integer = 1 To PageInfo.Length - 1
                pdf.NewPage()
                pdf.DrawImage(PageInfo(i).Image, pdf.PageRectangle)
            Next
            Return pdf
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Runs at the start of every print job, including each preview rendering, resetting the
    ''' counters Bong_PrintPage advances across pages so a repeated job starts again from the first
    ''' item.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As Printing.PrintEventArgs)
        mPageCount = 0
        mCurrentPrintItem = 0
        mCurrentPrintSubItem = -1
    End Sub


End Class
