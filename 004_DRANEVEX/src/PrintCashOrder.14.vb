' Prepares cash receipts for an Order and sends them to a printer, a preview window or a PDF:
' temporary receipts, sales or return receipts, copies and payout-signature slips. Each entry
' point may first register the print with CleanCash and keep the control data it returns. It then
' sets shared mode fields such as mName, mCopy, mNotValidAsReceipt, mPayoutSignature, mReceiptText
' and mImage before any rendering starts. Output goes either to a PrintDocument with a narrow or
' A4 page handler, or to the OPOS printer. Assign Order first, because its setter fixes mCulture,
' which the localized receipt titles use.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Collections.Generic
Imports PELLANOR

Partial Public Class PrintCashOrder
    ''' <summary>
    ''' Filled from the CleanCash response in PrintTemporary, PrintCopy and Print, and left
    ''' unchanged when CleanCash is not in use.
    ''' </summary>
    Private Property mUnitId As String
    Private Property mControlCode As String
    Private Property mReceiptId As Integer
    Private Property mPosId As String
    ''' <summary>
    ''' Set from SignatureLog.GetReceiptNo for real receipts. PrintTemporary does not set it, so it
    ''' keeps any earlier value.
    ''' </summary>
    Private Property mReceiptNo As Integer

    ''' <summary>
    ''' Setting the order also recomputes mCulture, so the title strings chosen later follow the
    ''' customer's language. The setter calls mOrder.GetCustomer, so the assigned order needs a
    ''' customer.
    ''' </summary>
    Public Property Order As Order
        Get
            Return mOrder
        End Get
        Set(ByVal value As Order)
            mOrder = value
            SetCulture()
        End Set
    End Property

    Private Sub SetCulture()
        ' The culture comes only from the customer's language, not from the machine's culture.
        mCulture = RegionalInfo.GetCultureInfo(mOrder.GetCustomer.Language)
    End Sub

    ''' <summary>
    ''' Rebuilds mLines from the order lines. When the merge setting is on, it folds repeated
    ''' identical lines into one printed line. It runs only for the narrow layout and the OPOS path;
    ''' the A4 handler is attached without calling it.
    ''' </summary>
    Private Sub MakePrintLines()
        mLines.Clear()
        If mSetup Is Nothing Then
            ' Created lazily here because CentralizedGiftCardId is read just below.
            mSetup = New Setup
        End If
        For Each tmpOrderLine As OrderLine In mOrder.OrderLines
            ' A line is kept separate when merging is off, when it has serial numbers, or when it
            ' is the centralized gift card article, so those lines are never merged.
            If Not mSetupPrinting.MergeLinesReceipt OrElse tmpOrderLine.SerialNumbers.Count > 0 OrElse tmpOrderLine.Article.ID = mSetup.CentralizedGiftCardId Then
                ' With net receipts, prices and amounts are printed without VAT, except for
                ' Contribution lines, which keep their gross figures.
                If mSetupPrinting.NetReceipt AndAlso tmpOrderLine.VatBase <> VatBase.Contribution Then
                    mLines.Add(New OrderLinePrintInfo(tmpOrderLine.Article, tmpOrderLine.Count, tmpOrderLine.NetPrice, tmpOrderLine.Description,
                                              tmpOrderLine.Discount, tmpOrderLine.NetAmount, tmpOrderLine.Info, tmpOrderLine.SerialNumbers, tmpOrderLine.GetPriceType = OLPriceType.Offer, tmpOrderLine.VatPercentage, tmpOrderLine.ID))
                Else
                    mLines.Add(New OrderLinePrintInfo(tmpOrderLine.Article, tmpOrderLine.Count, tmpOrderLine.Price, tmpOrderLine.Description,
                                              tmpOrderLine.Discount, tmpOrderLine.Amount, tmpOrderLine.Info, tmpOrderLine.SerialNumbers, tmpOrderLine.GetPriceType = OLPriceType.Offer, tmpOrderLine.VatPercentage, tmpOrderLine.ID))
                End If
            Else
                ' Merge rule: same article number, price, description, discount and info, and the
                ' earlier line has no serial numbers. For example, 2 × 10 (amount 20) followed by
                ' 1 × 10 (amount 10) becomes one line of 3 with amount 30.
                Dim mergedLine As Boolean = False
                For Each allreadyPrintedLine As OrderLinePrintInfo In mLines
                    If tmpOrderLine.ArticleNo = allreadyPrintedLine.Article.ArticleNo AndAlso
                        tmpOrderLine.Price = allreadyPrintedLine.Price AndAlso
                        tmpOrderLine.Description = allreadyPrintedLine.Description AndAlso
                        tmpOrderLine.Discount = allreadyPrintedLine.Discount AndAlso
                        tmpOrderLine.Info = allreadyPrintedLine.Info AndAlso
                        allreadyPrintedLine.SerialNumbers.Count = 0 Then
                        'Merge the lines

                        allreadyPrintedLine.Count += tmpOrderLine.Count
                        ' The amount added follows the same net-or-gross rule as a new line, so a
                        ' merged total matches what separate lines would have shown.
                        If mSetupPrinting.NetReceipt AndAlso tmpOrderLine.VatBase <> VatBase.Contribution Then
                            allreadyPrintedLine.Amount += tmpOrderLine.NetAmount
                        Else
                            allreadyPrintedLine.Amount += tmpOrderLine.Amount
                        End If
                        mergedLine = True
                    End If
                Next
                ' No earlier line matched, so this line starts a new printed entry that later
                ' lines may merge into.
                If Not mergedLine Then
                    If mSetupPrinting.NetReceipt AndAlso tmpOrderLine.VatBase <> VatBase.Contribution Then
                        mLines.Add(New OrderLinePrintInfo(tmpOrderLine.Article, tmpOrderLine.Count, tmpOrderLine.NetPrice, tmpOrderLine.Description,
                                                  tmpOrderLine.Discount, tmpOrderLine.NetAmount, tmpOrderLine.Info, tmpOrderLine.SerialNumbers, tmpOrderLine.GetPriceType = OLPriceType.Offer, tmpOrderLine.VatPercentage, tmpOrderLine.ID))
                    Else
                        mLines.Add(New OrderLinePrintInfo(tmpOrderLine.Article, tmpOrderLine.Count, tmpOrderLine.Price, tmpOrderLine.Description,
                                                  tmpOrderLine.Discount, tmpOrderLine.Amount, tmpOrderLine.Info, tmpOrderLine.SerialNumbers, tmpOrderLine.GetPriceType = OLPriceType.Offer, tmpOrderLine.VatPercentage, tmpOrderLine.ID))
                    End If
                End If
            End If
        Next
        ' These counters are reset on every rebuild, so values left over from an earlier print on
        ' the same instance do not carry into this one.
        mWidestAmount = 0
        mCurrentLine = 0
        mCurrentSection = 0
        mCurrentPos = 0
        mCurrentPosCounter = 0

        ' Becomes True as soon as any printed line is flagged as an offer price. The loop stops at
        ' the first one found.
        mOfferPriceMarked = False
        For Each tmpLine As OrderLinePrintInfo In mLines
            If tmpLine.Offer Then
                mOfferPriceMarked = True
                Exit For
            End If
        Next


    End Sub

    ''' <summary>
    ''' Prints a proforma receipt that is marked as not valid as a receipt. The text comes from
    ''' TempCashReceiptText, dated with the current time, and the print is logged as
    ''' TemporaryCashReceipt.
    ''' </summary>
    Public Sub PrintTemporary(ByVal Printer As String)
        If SetupUI.GetUseCleanCash() Then
            If CleanCash.IsDefined Then
                Dim response As CleanCash.OperationResult = CleanCash.Print(mOrder, CleanCash.ReceiptType.Proforma)
                ' Any result other than OK stops the print here, unlike Print and PrintCopy, which
                ' reject only PrintedBefore and Failed.
                If response.Result <> CleanCash.OperationResult.ResultEnum.OK Then
                    Throw New WarningException("Kan ikke skrive Ut. CleanCash gav feilmelding: " & response.Message)
                Else
                    mControlCode = response.ControlCode
                    mUnitId = response.UnitId
                    mReceiptId = response.ReceiptId
                    mPosId = response.PosId
                End If
            Else
                ' When CleanCash is required but not installed, nothing is printed and nothing is
                ' logged.
                Throw New WarningException("CleanCash er ikke installert - Kan ikke skrive ut")
            End If
        End If
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If
        ' A local logo takes priority over the shared logo.
        If mSetup.LocalLogo IsNot Nothing Then
            mImage = mSetup.LocalLogo
        Else
            mImage = mSetup.Logo
        End If
        mName = "Foreløpig kvittering"
        mCopy = False
        mNotValidAsReceipt = True
        mPayoutSignature = False
        mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)
        ' AndAlso binds tighter than OrElse. The PrintDocument path is used when a non-blank
        ' printer other than the shared cash printer is named, or whenever OPOS is inactive.
        ' Otherwise the receipt goes to the OPOS printer.
        If Not String.IsNullOrWhiteSpace(Printer) AndAlso Setup.SharedCashPrinter <> Printer OrElse OposPrinter.IsActive = False Then
            mPrintDocument = New PrintDocument
            mPrintDocument.PrintController = New StandardPrintController
            mPrintDocument.DocumentName = "Foreløpig kvittering"
            mPrintDocument.PrinterSettings.PrinterName = Printer
            ' If the named printer is not valid, the name is cleared so the system default printer
            ' is used instead.
            If Not mPrintDocument.PrinterSettings.IsValid Then
                mPrintDocument.PrinterSettings.PrinterName = Nothing
            End If
            ' PrintableArea is measured in hundredths of an inch, so under 500 means narrower than
            ' 5 inches. An 80 mm roll (about 315) takes the receipt layout, and A4 (about 827)
            ' takes the A4 layout.
            If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
                AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
                MakePrintLines()
            Else
                AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
            End If
            ' The page counter is reset before Print so page numbering starts again for this
            ' document.
            mPageCount = 0
            mPrintDocument.Print()
        Else
            MakePrintLines()
            CashReciept_OPOS(OposPrinter.Printer)
        End If
        Log.WriteLog(LogTypeEnum.TemporaryCashReceipt,
         My.Computer.Name, My.User.Name, mOrder.ID,
         mOrder.Employee.ID, mOrder.Employee.Name,
         mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.TemporaryCashReceipt),
         mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
    End Sub

    ''' <summary>
    ''' Prints a copy of a finished cash receipt and allows only one: an existing CashReceiptCopy
    ''' log entry for this order, or a PrintedBefore answer from CleanCash, stops it. The employee
    ''' and dtg id are passed in rather than taken from the order.
    ''' </summary>
    Public Sub PrintCopy(ByVal printer As String, ByVal employeeId As Integer, ByVal employeeName As String, ByVal dtgId As Integer)
        Dim ReadLogs As List(Of Log) = Log.ReadLog(Nothing, Nothing, {CInt(LogTypeEnum.CashReceiptCopy)}, 0, String.Empty, 0, 0, String.Empty, Nothing, OrderType.Cash, mOrder.ID, Nothing, Nothing)
        If ReadLogs.Count > 0 Then
            Throw New WarningException("Kan ikke skrive ut. Den er skrevet ut før")
        End If

        If SetupUI.GetUseCleanCash Then
            If CleanCash.IsDefined Then
                Dim response As CleanCash.OperationResult = CleanCash.Print(mOrder, CleanCash.ReceiptType.Copy)
                If response.Result = CleanCash.OperationResult.ResultEnum.PrintedBefore Then
                    Throw New WarningException("Kan ikke skrive ut. Den er skrevet ut før")
                ElseIf response.Result = CleanCash.OperationResult.ResultEnum.Failed Then
                    Throw New WarningException("Kan ikke skrive ut. CleanCash gav feilmelding: " & response.Message)
                Else
                    mControlCode = response.ControlCode
                    mUnitId = response.UnitId
                    mReceiptId = response.ReceiptId
                    mPosId = response.PosId
                End If
            Else
                Throw New WarningException("CleanCash er ikke installert - Kan ikke skrive ut")
            End If
        End If
        ' The receipt number is fetched after the CleanCash check, so a rejected copy never
        ' reaches it.
        mReceiptNo = SignatureLog.GetReceiptNo(mOrder)

        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If
        If mSetup.LocalLogo IsNot Nothing Then
            mImage = mSetup.LocalLogo
        Else
            mImage = mSetup.Logo
        End If
        ' The date printed is the invoice date, falling back to the order date, so a copy shows
        ' the original sale date and not the time of reprint.
        mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(mOrder.OrderDate))

        If mOrder.Amount < 0 Then
            mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
        Else
            mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
        End If

        mCopy = True
        ' The copy marking is dropped when no original CashReceipt log exists. The receipt then
        ' prints and is logged as an original CashReceipt instead of ManualCashReceipt.
        ReadLogs = Log.ReadLog(Nothing, Nothing, {CInt(LogTypeEnum.CashReceipt)}, 0, String.Empty, 0, 0, String.Empty, Nothing, OrderType.All, mOrder.ID, Nothing, Nothing)
        If ReadLogs.Count = 0 Then
            mCopy = False
        End If
        mNotValidAsReceipt = False
        mPayoutSignature = False

        If Not String.IsNullOrWhiteSpace(printer) AndAlso Setup.SharedCashPrinter <> printer OrElse OposPrinter.IsActive = False Then
            mPrintDocument = New PrintDocument
            mPrintDocument.PrintController = New StandardPrintController
            mPrintDocument.DocumentName = "Salgskvittering"
            mPrintDocument.PrinterSettings.PrinterName = printer
            If Not mPrintDocument.PrinterSettings.IsValid Then
                mPrintDocument.PrinterSettings.PrinterName = Nothing
            End If
            If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
                AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
                MakePrintLines()
            Else
                AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
            End If
            mPageCount = 0
            mPrintDocument.Print()
        Else
            MakePrintLines()
            CashReciept_OPOS(OposPrinter.Printer)
        End If

        ' The log type follows mCopy, so the log records whether this counted as the copy or as
        ' the first original.
        If mCopy Then
            Log.WriteLog(LogTypeEnum.ManualCashReceipt,
             My.Computer.Name, My.User.Name, mOrder.ID,
             employeeId, employeeName,
             mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.ManualCashReceipt),
             mOrder.Amount, dtgId, True, Nothing)
        Else
            Log.WriteLog(LogTypeEnum.CashReceipt,
             My.Computer.Name, My.User.Name, mOrder.ID,
             employeeId, employeeName,
             mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt),
             mOrder.Amount, dtgId, True, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Prints the sales or return receipt. When SkipPrintIfPossible is set, it may log the sale
    ''' without printing. In both cases it goes on to PrintReturnNote and PrintGiftcard.
    ''' </summary>
    Public Sub Print(ByVal Printer As String, ByVal SkipPrintIfPossible As Boolean)
        If SetupUI.GetUseCleanCash() Then
            If CleanCash.IsDefined Then
                Dim response As CleanCash.OperationResult = CleanCash.Print(mOrder, CleanCash.ReceiptType.Sales)
                ' PrintedBefore blocks a second sales print of the same order through CleanCash.
                If response.Result = CleanCash.OperationResult.ResultEnum.PrintedBefore Then
                    Throw New WarningException("Kan ikke skrive Ut. Den er skrevet ut før")
                ElseIf response.Result = CleanCash.OperationResult.ResultEnum.Failed Then
                    Throw New WarningException("Kan ikke skrive Ut. CleanCash gav feilmelding: " & response.Message)
                Else
                    mControlCode = response.ControlCode
                    mUnitId = response.UnitId
                    mReceiptId = response.ReceiptId
                    mPosId = response.PosId
                End If
            Else
                Throw New WarningException("CleanCash er ikke installert - Kan ikke skrive ut")
            End If
        End If

        Dim ProductLines As Boolean = False

        ' ProductLines is computed only for negative orders that are not refund notes. It is True
        ' when at least one line still has a positive count, as in a return of -1 combined with a
        ' new sale of +1.
        If mOrder.Amount < 0 And Not mOrder.RefundNote Then
            For Each ol As OrderLine In mOrder.OrderLines
                If ol.Count > 0 Then
                    ProductLines = True
                    Exit For
                End If
            Next
        End If

        Dim IntegratedPayment As Boolean = False
        ' The flag depends on the first cash payment alone, because the loop exits after one pass.
        ' It is True when that payment is not an integrated payment.
        For Each cp As CashPayment In mOrder.CashPayments
            If Not cp.IsIntegratedPayment Then
                IntegratedPayment = True
            End If
            Exit For
        Next

        ' Printing is skipped only when skipping was requested, the amount is zero or positive,
        ' ProductLines and IntegratedPayment are both False, and at least one cash payment exists.
        ' Every other case prints.
        If Not SkipPrintIfPossible OrElse mOrder.Amount < 0 OrElse ProductLines OrElse IntegratedPayment OrElse mOrder.CashPayments.Count = 0 Then
            mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
            If mSetup Is Nothing Then
                mSetup = New Setup
            End If
            If mSetupPrinting Is Nothing Then
                mSetupPrinting = New SetupPrinting
            End If
            If mSetup.LocalLogo IsNot Nothing Then
                mImage = mSetup.LocalLogo
            Else
                mImage = mSetup.Logo
            End If
            ' Unlike PrintCopy, a missing invoice date falls back to the current time.
            mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))

            If mOrder.Amount < 0 Then
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
            Else
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
            End If

            mCopy = False
            mNotValidAsReceipt = False
            mPayoutSignature = False

            If Not String.IsNullOrWhiteSpace(Printer) AndAlso Setup.SharedCashPrinter <> Printer OrElse OposPrinter.IsActive = False Then
                mPrintDocument = New PrintDocument
                mPrintDocument.PrintController = New StandardPrintController
                mPrintDocument.DocumentName = "Salgskvittering"
                mPrintDocument.PrinterSettings.PrinterName = Printer
                If Not mPrintDocument.PrinterSettings.IsValid Then
                    mPrintDocument.PrinterSettings.PrinterName = Nothing
                End If
                If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
                    AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
                    MakePrintLines()
                Else
                    AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
                End If
                mPageCount = 0
                ' A refund note prints RefundNoteCount copies through the Copies setting. A value
                ' of 1 or less leaves the default single copy.
                If mOrder.RefundNote Then
                    If mSetupPrinting.RefundNoteCount > 1 Then
                        mPrintDocument.PrinterSettings.Copies = CShort(mSetupPrinting.RefundNoteCount)
                    End If
                ElseIf mOrder.Amount < 0 Then
                    ' For a negative order, the ordinary receipt is printed first only when it has
                    ' product lines or receipt text. mPayoutSignature is then set, so the Print
                    ' call further down produces the payout-signature version.
                    If ProductLines OrElse Not String.IsNullOrWhiteSpace(mOrder.RecieptText) Then
                        mPrintDocument.Print()
                    End If
                    mPayoutSignature = True
                End If
                ' When the printer cannot produce the requested number of copies itself, Copies is
                ' set to 1 and the document is printed that many times. For example, 3 copies on a
                ' printer with a maximum of 1 gives three separate Print calls.
                If mPrintDocument.PrinterSettings.Copies > 1 AndAlso mPrintDocument.PrinterSettings.Copies > mPrintDocument.PrinterSettings.MaximumCopies Then
                    Dim CopiesCopy As Short = mPrintDocument.PrinterSettings.Copies
                    mPrintDocument.PrinterSettings.Copies = 1
                    For i As Integer = 1 To CopiesCopy
                        mPrintDocument.Print()
                    Next
                Else
                    mPrintDocument.Print()
                End If
            Else
                MakePrintLines()
                ' OPOS has no copy count, so a refund note is printed once and then repeated. A
                ' RefundNoteCount of 3 runs the loop for 2 and 3, giving three slips in total.
                If mOrder.RefundNote Then
                    CashReciept_OPOS(OposPrinter.Printer)
                    If mSetupPrinting.RefundNoteCount > 1 Then
                        For i As Integer = 2 To mSetupPrinting.RefundNoteCount
                            CashReciept_OPOS(OposPrinter.Printer)
                        Next
                    End If
                ElseIf mOrder.Amount < 0 Then
                    If ProductLines OrElse Not String.IsNullOrWhiteSpace(mOrder.RecieptText) Then
                        CashReciept_OPOS(OposPrinter.Printer)
                    End If
                    mPayoutSignature = True
                    CashReciept_OPOS(OposPrinter.Printer)
                Else
                    CashReciept_OPOS(OposPrinter.Printer)
                End If
            End If
            Log.WriteLog(LogTypeEnum.CashReceipt,
             My.Computer.Name, My.User.Name, mOrder.ID,
             mOrder.Employee.ID, mOrder.Employee.Name,
             mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt),
             mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Else
            ' A skipped print is still logged as NoPrintCashReceipt, with the receipt content
            ' built as for a CashReceipt.
            Log.WriteLog(LogTypeEnum.NoPrintCashReceipt,
             My.Computer.Name, My.User.Name, mOrder.ID,
             mOrder.Employee.ID, mOrder.Employee.Name,
             mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt),
             mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
        End If

        ' Return notes and gift cards are handled whether or not the receipt itself was printed.
        PrintReturnNote(Printer)
        PrintGiftcard(Printer)
    End Sub

    ''' <summary>
    ''' Writes the NoPrintCashReceipt log entry for the current order without printing and without
    ''' contacting CleanCash.
    ''' </summary>
    Public Sub LogCashReceipt()
        Log.WriteLog(LogTypeEnum.NoPrintCashReceipt,
         My.Computer.Name, My.User.Name, mOrder.ID,
         mOrder.Employee.ID, mOrder.Employee.Name,
         mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt),
         mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the receipt on screen in a preview dialog whose print button is hidden, so this path
    ''' cannot print. It writes no log entry and does not contact CleanCash.
    ''' </summary>
    Public Sub PreviewCashOrder(ByVal Printer As String)

        mPrintDocument = New PrintDocument
        mPrintDocument.PrintController = New StandardPrintController
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If
        If mSetup.LocalLogo IsNot Nothing Then
            mImage = mSetup.LocalLogo
        Else
            mImage = mSetup.Logo
        End If

        mPrintDocument.DocumentName = "Kassekvittering"
        mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, If(mOrder.InvoiceDate, Now))
        mPayoutSignature = False
        ' Cash orders preview as a copy with their receipt number. Other order types are marked
        ' not valid as a receipt, and mCopy is not touched for them.
        If mOrder.OrderType = OrderType.Cash Then
            mCopy = True
            mNotValidAsReceipt = False
            mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
        Else
            mNotValidAsReceipt = True
        End If

        If mOrder.Amount < 0 Then
            mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
        Else
            mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
        End If

        mPrintDocument.PrinterSettings.PrinterName = Printer
        If mPrintDocument.PrinterSettings.IsValid = False Then
            mPrintDocument.PrinterSettings.PrinterName = Nothing
        End If

        If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
            AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
            MakePrintLines()
        Else
            AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
        End If
        mPageCount = 0

        Using tmpPreview As New System.Windows.Forms.PrintPreviewDialog
            Dim tmpToolStripItem As System.Windows.Forms.ToolStripItem
            ' "ToolStrip1" and "PrintToolStripButton" are looked up by control name inside the
            ' standard PrintPreviewDialog to reach its print button.
            tmpToolStripItem = CType(tmpPreview.Controls("ToolStrip1"), System.Windows.Forms.ToolStrip).Items("PrintToolStripButton")
            tmpToolStripItem.Available = False
            tmpPreview.StartPosition = Windows.Forms.FormStartPosition.CenterScreen
            tmpPreview.Height = My.Computer.Screen.WorkingArea.Height
            tmpPreview.Width = 900
            tmpPreview.Name = "Kassekvittering"
            tmpPreview.PrintPreviewControl.Zoom = 1
            tmpPreview.Document = mPrintDocument
            ' The width is set twice: first to a starting width, then, after the document is
            ' attached at zoom 1, to the preview's preferred width plus a 60-pixel margin.
            tmpPreview.Width = tmpPreview.PrintPreviewControl.PreferredSize.Width + 60
            tmpPreview.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Renders the receipt through a PreviewPrintController, so no paper is printed, and copies
    ''' each rendered page image onto a page of a C1PdfDocument. It returns Nothing when no page was
    ''' produced. It writes no log entry and does not contact CleanCash.
    ''' </summary>
    Public Function GetCashOrderPdf(ByVal Printer As String) As C1.C1Pdf.C1PdfDocument
        mPrintDocument = New PrintDocument

        Dim printController As New PreviewPrintController
        mPrintDocument.PrintController = printController
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting
        End If
        If mSetup.LocalLogo IsNot Nothing Then
            mImage = mSetup.LocalLogo
        Else
            mImage = mSetup.Logo
        End If

        mPrintDocument.DocumentName = "Kassekvittering"
        mPayoutSignature = False
        ' Cash orders get the electronic sales or return title and count as a copy only if an
        ' original CashReceipt log exists. Other order types are rendered as a temporary receipt.
        If mOrder.OrderType = OrderType.Cash Then
            mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, If(mOrder.InvoiceDate, Now))
            If mOrder.Amount < 0 Then
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ElectronicReturnReceipt", mCulture)
            Else
                mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ElectronicSalesReceipt", mCulture)
            End If
            mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
            mNotValidAsReceipt = False
            mCopy = True
            Dim CopyLogs As List(Of Log) = Log.ReadLog(Nothing, Nothing, {CInt(LogTypeEnum.CashReceipt)}, 0, String.Empty, 0, 0, String.Empty, Nothing, OrderType.All, mOrder.ID, Nothing, Nothing)
            If CopyLogs.Count = 0 Then
                mCopy = False
            End If
        Else
            mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)
            mName = "Foreløpig kvittering"
            mCopy = False
            mNotValidAsReceipt = True
        End If

        mPrintDocument.PrinterSettings.PrinterName = Printer
        If mPrintDocument.PrinterSettings.IsValid = False Then
            mPrintDocument.PrinterSettings.PrinterName = Nothing
        End If

        If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
            AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
            MakePrintLines()
        Else
            AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
        End If
        mPageCount = 0
        ' With the preview controller in place, Print only fills the page list that
        ' GetPreviewPageInfo returns below.
        mPrintDocument.Print()

        Dim pages() As System.Drawing.Printing.PreviewPageInfo = printController.GetPreviewPageInfo()
        If pages.Length > 0 Then
            ' Each PDF page takes the size of the document's default paper, and every page image
            ' is stretched over the full page rectangle.
            Dim resultPDF As New C1.C1Pdf.C1PdfDocument(New SizeF(mPrintDocument.DefaultPageSettings.PaperSize.Width, mPrintDocument.DefaultPageSettings.PaperSize.Height))
            resultPDF.FontType = C1.C1Pdf.FontTypeEnum.Embedded
            resultPDF.DrawImage(pages(0).Image, resultPDF.PageRectangle)
            For i As Integer = 1 To pages.Length - 1
                resultPDF.NewPage()
                resultPDF.DrawImage(pages(i).Image, resultPDF.PageRectangle)
            Next
            Return resultPDF
        Else
            Return Nothing
        End If
    End Function

End Class
