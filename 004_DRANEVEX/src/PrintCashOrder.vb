' Prints, previews or exports as PDF the receipt for one order, after the order has been
' optionally signed through CleanCash. The Order setter must run first, because it fixes the
' culture used for localized titles. Each public print method follows the same steps. It first
' asks CleanCash for a signature, then loads setup and logo, then sets the title and flag fields
' that describe the receipt kind. After that it sends output either to an OPOS receipt printer or
' to a PrintDocument, and finally writes a log entry. MakePrintLines builds the shared line list
' and resets the paging cursors before any receipt-width rendering.
Imports C1.C1Pdf
Imports PELLANOR
Imports DRANEVEX.CleanCash
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class PrintCashOrder


	Private mOrder As Order

	''' <summary>
	''' Setting the order also sets mCulture from the customer's language, so any receipt title
	''' looked up afterwards uses that language.
	''' </summary>
	Public Property Order() As Order
		Get
			Return mOrder
		End Get
		Set(ByVal value As Order)
			mOrder = value
			SetCulture()
		End Set
	End Property

	''' <summary>
	''' Created on first use by each public method if still Nothing, so callers do not have to
	''' supply it.
	''' </summary>
	Private mSetup As Setup
	''' <summary>
	''' Footer text with field and date codes already filled in for the current order.
	''' </summary>
	Private mReceiptText As String
	Private mName As String
	''' <summary>
	''' True for provisional receipts, and for previewed or exported non-cash orders.
	''' </summary>
	Private mNotValidAsReceipt As Boolean
	''' <summary>
	''' Set for the second print of a negative-amount sale, which is the payout signature version.
	''' </summary>
	Private mPayoutSignature As Boolean
	''' <summary>
	''' True when an earlier original CashReceipt log entry exists for the order, so this print is a
	''' copy.
	''' </summary>
	Private mCopy As Boolean
	Private mSetupPrinting As SetupPrinting
	Private mOrderLines As SmartList(Of OrderLine)
	''' <summary>
	''' Rebuilt on each MakePrintLines call, which clears it first; holds the lines that will be
	''' printed, merged or not.
	''' </summary>
	Private mLines As New List(Of OrderLinePrintInfo)
	Private mWidestAmount As Single
	Private mWidestCount As Single
	Private mWidestDiscount As Single
	Private mExtraLine As Boolean
	Private mImage As Image
	''' <summary>
	''' Paging cursors that MakePrintLines sets to zero, so that a new print starts at the first
	''' line and section.
	''' </summary>
	Private mCurrentLine As Integer
	Private mCurrentSection As Integer
	Private mOfferPriceMarked As Boolean
	Private mCurrentPos As Integer
	Private mCurrentPosCounter As Integer
	''' <summary>
	''' Set to zero before every Print or preview call so that page numbering restarts.
	''' </summary>
	Private mPageCount As Integer
	Private WithEvents mPrintDocument As Printing.PrintDocument
	Private mCulture As CultureInfo
	''' <summary>
	''' These five values come from the latest CleanCash result; the receipt number comes from
	''' SignatureLog instead.
	''' </summary>
	Private Property mUnitId As String
	Private Property mControlCode As String
	Private Property mReceiptId As Integer
	Private Property mPosId As String
	Private Property mReceiptNo As Integer
	Private mGiftCardNo As String
	Private mArticleNoWidth As Single
	Private mArticleNoPos As Single
	Private mDescriptionWidth As Single
	Private mDescriptionPos As Single
	Private mCountWidth As Single
	Private mCountPos As Single
	Private mUnitWidth As Single
	Private mUnitPos As Single
	Private mPriceWidth As Single
	Private mPricePos As Single
	Private mPriceText As String
	Private mDiscountWidth As Single
	Private mDiscountPos As Single
	Private mAmountWidth As Single
	Private mAmountPos As Single
	Private mAmountText As String
	Private mSerialNoTextWidth As Single
	Private mVatPos As Single
	Private mVatWidth As Single

	''' <summary>
	''' Throws if no order has been assigned, since the customer is read through mOrder.
	''' </summary>
	Private Sub SetCulture()
		mCulture = RegionalInfo.GetCultureInfo(mOrder.GetCustomer().Language)
	End Sub

	''' <summary>
	''' Builds mLines from the order lines, which are merged when the setup asks for it. For
	''' example, two lines of the same article at price 50, with counts 1 and 2 and no serial
	''' numbers, become one line with count 3 and amount 150.
	''' </summary>
	Private Sub MakePrintLines()
		mLines.Clear()
		If mSetup Is Nothing Then mSetup = New Setup
		For Each lOrderLine As OrderLine In mOrder.OrderLines
			' A line keeps its own row if merging is off, if it has serial numbers, or if it is
			' the centralized gift card article. Otherwise it goes to the merge branch below.
			If Not (mSetupPrinting.MergeLinesReceipt AndAlso lOrderLine.SerialNumbers.Count <= 0) OrElse lOrderLine.Article.ID = mSetup.CentralizedGiftCardId Then
				' Net receipts show prices and amounts without VAT, except for lines whose VAT
				' base is Contribution, which keep gross values.
				If mSetupPrinting.NetReceipt AndAlso Not lOrderLine.VatBase = VatBase.Contribution Then
					mLines.Add(New OrderLinePrintInfo(lOrderLine.Article, lOrderLine.Count, lOrderLine.NetPrice, lOrderLine.Description, lOrderLine.Discount, lOrderLine.NetAmount, lOrderLine.Info, lOrderLine.SerialNumbers, lOrderLine.GetPriceType = OLPriceType.Offer, lOrderLine.VatPercentage, lOrderLine.ID))
				Else
					mLines.Add(New OrderLinePrintInfo(lOrderLine.Article, lOrderLine.Count, lOrderLine.Price, lOrderLine.Description, lOrderLine.Discount, lOrderLine.Amount, lOrderLine.Info, lOrderLine.SerialNumbers, lOrderLine.GetPriceType = OLPriceType.Offer, lOrderLine.VatPercentage, lOrderLine.ID))
				End If
			Else
				Dim lAdded As Boolean = False
				For Each lLine As OrderLinePrintInfo In mLines
					' A line matches only if article number, price, description, discount and info
					' are all equal and the target row has no serial numbers.
					If lOrderLine.ArticleNo = lLine.Article.ArticleNo AndAlso lOrderLine.Price = lLine.Price AndAlso lOrderLine.Description = lLine.Description AndAlso lOrderLine.Discount = lLine.Discount AndAlso lOrderLine.Info = lLine.Info AndAlso lLine.SerialNumbers.Count = 0 Then
						lLine.Count += lOrderLine.Count
						If mSetupPrinting.NetReceipt AndAlso Not lOrderLine.VatBase = VatBase.Contribution Then
							lLine.Amount += lOrderLine.NetAmount
						Else
							lLine.Amount += lOrderLine.Amount
						End If
						lAdded = True
					End If
				Next
				' If no existing row matched, the line starts a new row that later lines can merge
				' into.
				If Not lAdded Then
					If mSetupPrinting.NetReceipt AndAlso Not lOrderLine.VatBase = VatBase.Contribution Then
						mLines.Add(New OrderLinePrintInfo(lOrderLine.Article, lOrderLine.Count, lOrderLine.NetPrice, lOrderLine.Description, lOrderLine.Discount, lOrderLine.NetAmount, lOrderLine.Info, lOrderLine.SerialNumbers, lOrderLine.GetPriceType = OLPriceType.Offer, lOrderLine.VatPercentage, lOrderLine.ID))
					Else
						mLines.Add(New OrderLinePrintInfo(lOrderLine.Article, lOrderLine.Count, lOrderLine.Price, lOrderLine.Description, lOrderLine.Discount, lOrderLine.Amount, lOrderLine.Info, lOrderLine.SerialNumbers, lOrderLine.GetPriceType = OLPriceType.Offer, lOrderLine.VatPercentage, lOrderLine.ID))
					End If
				End If
			End If
		Next
		' Clears layout and paging state so that a second print from the same instance starts
		' fresh.
		mWidestAmount = 0.0F
		mCurrentLine = 0
		mCurrentSection = 0
		mCurrentPos = 0
		mCurrentPosCounter = 0
		mOfferPriceMarked = False
		' mOfferPriceMarked becomes True as soon as any printed line has an offer price.
		For Each lLine As OrderLinePrintInfo In mLines
			If lLine.Offer Then
				mOfferPriceMarked = True
				Exit For
			End If
		Next
	End Sub

	''' <summary>
	''' Prints a provisional receipt, which is marked as not valid as a receipt, and logs it as
	''' TemporaryCashReceipt.
	''' </summary>
	Public Sub PrintTemporary(ByVal Printer As String)
		' Signing runs before any output. A WarningException here stops the method before anything
		' is printed or logged.
		If SetupUI.GetUseCleanCash Then
			If CleanCash.IsDefined Then
				Dim lResult As OperationResult = CleanCash.Print(mOrder, ReceiptType.Proforma)
				Select Case lResult.Result
					' For a proforma receipt, an order that was already printed counts as a
					' failure, just like a CleanCash error.
					Case OperationResult.ResultEnum.PrintedBefore, OperationResult.ResultEnum.Failed
						Throw New WarningException("Kan ikke skrive Ut. CleanCash gav feilmelding: " & lResult.Message)
					Case Else
						' The signing result is stored in the instance so that it belongs to this
						' receipt.
						mControlCode = lResult.ControlCode
						mUnitId = lResult.UnitId
						mReceiptId = lResult.ReceiptId
						mPosId = lResult.PosId
				End Select
			Else
				Throw New WarningException("CleanCash er ikke installert - Kan ikke skrive ut")
			End If
		End If


		If mSetup Is Nothing Then mSetup = New Setup
		If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

		' A local logo takes priority over the shared setup logo.
		If mSetup.LocalLogo IsNot Nothing Then
			mImage = mSetup.LocalLogo
		Else
			mImage = mSetup.Logo
		End If

		mName = "Foreløpig kvittering"
		mCopy = False
		mNotValidAsReceipt = True
		mPayoutSignature = False
		' The provisional text is filled using the current time, not the order date.
		mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)

		' An empty printer name, or the shared cash printer's name, sends output to the OPOS
		' printer, but only while it is active. Any other name goes through a PrintDocument.
		If (String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer) AndAlso OposPrinter.IsActive Then
			MakePrintLines()
			CashReciept_OPOS(OposPrinter.Printer)
		Else
			mPrintDocument = New Printing.PrintDocument
			' StandardPrintController prints without showing the progress dialog.
			mPrintDocument.PrintController = New StandardPrintController
			mPrintDocument.DocumentName = "Foreløpig kvittering"
			mPrintDocument.PrinterSettings.PrinterName = Printer
			' An unknown printer name is cleared, so PrintDocument falls back to the system
			' default printer.
			If Not mPrintDocument.PrinterSettings.IsValid Then _
				mPrintDocument.PrinterSettings.PrinterName = Nothing

			' PrintableArea is in hundredths of an inch, so a printable width under 500, meaning
			' under 5 inches, is treated as a roll printer. Only that layout needs mLines built
			' here.
			If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
				AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
				MakePrintLines()
			Else
				AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
			End If
			mPageCount = 0
			mPrintDocument.Print()
		End If

		Log.WriteLog(LogTypeEnum.TemporaryCashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.TemporaryCashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)

	End Sub

	''' <summary>
	''' Prints a copy of a sales or return receipt. If no original was ever logged, it prints and
	''' logs this one as the original instead.
	''' </summary>
	Public Sub PrintCopy(ByVal printer As String, ByVal employeeId As Integer, ByVal employeeName As String, ByVal dtgId As Integer)
		' Only one manual copy is allowed per order; any earlier ManualCashReceipt log entry
		' blocks a new one.
		If Log.ReadLog(Nothing, Nothing, New Integer() {LogTypeEnum.ManualCashReceipt}, 0, String.Empty, 0, 0, String.Empty, Nothing, OrderType.Cash, mOrder.ID, Nothing, Nothing).Count > 0 Then
			Throw New WarningException("Kan ikke skrive ut. Den er skrevet ut før")
		End If
		If SetupUI.GetUseCleanCash Then
			If CleanCash.IsDefined Then
				Dim lResult As OperationResult = CleanCash.Print(mOrder, ReceiptType.Copy)
				Select Case lResult.Result
					Case OperationResult.ResultEnum.PrintedBefore
						Throw New WarningException("Kan ikke skrive ut. Den er skrevet ut før")
					Case OperationResult.ResultEnum.Failed
						Throw New WarningException("Kan ikke skrive ut. CleanCash gav feilmelding: " & lResult.Message)
					Case Else
						mControlCode = lResult.ControlCode
						mUnitId = lResult.UnitId
						mReceiptId = lResult.ReceiptId
						mPosId = lResult.PosId
				End Select
			Else
				Throw New WarningException("CleanCash er ikke installert - Kan ikke skrive ut")
			End If
		End If

		' The receipt number comes from SignatureLog, so the copy shows the same number as the
		' original.
		mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
		If mSetup Is Nothing Then mSetup = New Setup
		If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

		If mSetup.LocalLogo IsNot Nothing Then
			mImage = mSetup.LocalLogo
		Else
			mImage = mSetup.Logo
		End If

		' The copy is dated by the invoice date, or by the order date if there is none, so
		' reprints do not show today's date.
		mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(mOrder.OrderDate))
		' A negative total prints under the return receipt title, and anything else under the
		' sales receipt title.
		If mOrder.Amount < 0 Then
			mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
		Else
			mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
		End If


		mCopy = True
		' mCopy stays True only when an original CashReceipt entry exists. With no entry, this
		' print becomes the original and the log type below changes to match.
		If Log.ReadLog(Nothing, Nothing, New Integer() {LogTypeEnum.CashReceipt}, 0, String.Empty, 0, 0, String.Empty, Nothing, , mOrder.ID, Nothing, Nothing).Count = 0 Then
			mCopy = False
		End If
		mNotValidAsReceipt = False
		mPayoutSignature = False
		If (String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer) AndAlso OposPrinter.IsActive Then
			MakePrintLines()
			CashReciept_OPOS(OposPrinter.Printer)
		Else
			mPrintDocument = New Printing.PrintDocument
			mPrintDocument.PrintController = New StandardPrintController
			mPrintDocument.DocumentName = "Salgskvittering"
			mPrintDocument.PrinterSettings.PrinterName = printer
			If Not mPrintDocument.PrinterSettings.IsValid Then _
				mPrintDocument.PrinterSettings.PrinterName = Nothing
			If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
				AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
				MakePrintLines()
			Else
				AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
			End If
			mPageCount = 0
			mPrintDocument.Print()
		End If


		If mCopy Then
			Log.WriteLog(LogTypeEnum.ManualCashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, employeeId, employeeName, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.ManualCashReceipt), mOrder.Amount, dtgId, True, Nothing)
		Else
			Log.WriteLog(LogTypeEnum.CashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, employeeId, employeeName, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt), mOrder.Amount, dtgId, True, Nothing)
		End If
	End Sub

	''' <summary>
	''' Prints the final receipt of a completed order. It may skip printing, but always writes a log
	''' entry, and it always goes on to the return note and gift card prints.
	''' </summary>
	Public Sub Print(ByVal Printer As String, ByVal SkipPrintIfPossible As Boolean)
		If SetupUI.GetUseCleanCash Then
			If CleanCash.IsDefined Then
				Dim lResult As OperationResult = CleanCash.Print(mOrder, ReceiptType.Sales)
				Select Case lResult.Result
					Case OperationResult.ResultEnum.PrintedBefore
						Throw New WarningException("Kan ikke skrive Ut. Den er skrevet ut før")
					Case OperationResult.ResultEnum.Failed
						Throw New WarningException("Kan ikke skrive Ut. CleanCash gav feilmelding: " & lResult.Message)
					Case Else
						mControlCode = lResult.ControlCode
						mUnitId = lResult.UnitId
						mReceiptId = lResult.ReceiptId
						mPosId = lResult.PosId
				End Select
			Else
				Throw New WarningException("CleanCash er ikke installert - Kan ikke skrive ut")
			End If
		End If

		Dim lHasSoldLines As Boolean = False
		' This is only checked for negative totals that are not refund notes. It finds whether a
		' return order also contains sold lines, meaning a positive count.
		If mOrder.Amount < 0 And Not mOrder.RefundNote Then
			For Each lOrderLine As OrderLine In mOrder.OrderLines
				If lOrderLine.Count > 0 Then
					lHasSoldLines = True
					Exit For
				End If
			Next
		End If


		Dim lPaymentCash As Boolean = False
		For Each lCashPayment As CashPayment In mOrder.CashPayments
			If Not lCashPayment.IsIntegratedPayment Then lPaymentCash = True
			Exit For
		Next

		' Printing is skipped only when skipping is allowed, the total is zero or more, no sold
		' lines were found and no cash payment was flagged. An order with no cash payments always
		' prints.
		If Not (SkipPrintIfPossible AndAlso mOrder.Amount >= 0 AndAlso Not lHasSoldLines AndAlso Not lPaymentCash) OrElse mOrder.CashPayments.Count = 0 Then
			mReceiptNo = SignatureLog.GetReceiptNo(mOrder)

			If mSetup Is Nothing Then mSetup = New Setup
			If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
			If mSetup.LocalLogo IsNot Nothing Then
				mImage = mSetup.LocalLogo
			Else
				mImage = mSetup.Logo
			End If

			mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
			If mOrder.Amount < 0 Then
				mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnReceipt", mCulture)
			Else
				mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SalesReceipt", mCulture)
			End If
			mCopy = False
			mNotValidAsReceipt = False
			mPayoutSignature = False
			If (String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer) AndAlso OposPrinter.IsActive Then
				MakePrintLines()
				' Refund notes print RefundNoteCount times on OPOS, and at least once even if the
				' count is 0 or 1.
				If mOrder.RefundNote Then
					CashReciept_OPOS(OposPrinter.Printer)
					If mSetupPrinting.RefundNoteCount > 1 Then
						For lCount As Integer = 2 To mSetupPrinting.RefundNoteCount
							CashReciept_OPOS(OposPrinter.Printer)
						Next
					End If
				ElseIf mOrder.Amount < 0 Then
					If lHasSoldLines OrElse (Not (String.IsNullOrWhiteSpace(mOrder.RecieptText))) Then
						CashReciept_OPOS(OposPrinter.Printer)
					End If
					mPayoutSignature = True
					CashReciept_OPOS(OposPrinter.Printer)
				Else
					CashReciept_OPOS(OposPrinter.Printer)
				End If
			Else
				mPrintDocument = New Printing.PrintDocument
				mPrintDocument.PrintController = New StandardPrintController
				mPrintDocument.DocumentName = "Salgskvittering"
				mPrintDocument.PrinterSettings.PrinterName = Printer
				If Not mPrintDocument.PrinterSettings.IsValid Then _
					mPrintDocument.PrinterSettings.PrinterName = Nothing

				If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
					AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
					MakePrintLines()
				Else
					AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
				End If
				mPageCount = 0
				' On a PrintDocument, refund note copies are requested through
				' PrinterSettings.Copies rather than a loop.
				If mOrder.RefundNote Then
					If mSetupPrinting.RefundNoteCount > 1 Then
						mPrintDocument.PrinterSettings.Copies = CShort(mSetupPrinting.RefundNoteCount)
					End If
				ElseIf mOrder.Amount < 0 Then
					' The normal return receipt is printed here. The Print call after this block
					' then prints the version with mPayoutSignature set.
					If lHasSoldLines OrElse (Not (String.IsNullOrWhiteSpace(mOrder.RecieptText))) Then
						mPrintDocument.Print()
					End If
					mPayoutSignature = True
				End If

				' If the driver cannot do as many copies as requested, the document is printed
				' once per copy instead. For example, Copies 3 with MaximumCopies 1 gives three
				' print jobs of one copy each.
				If mPrintDocument.PrinterSettings.Copies > 1 AndAlso mPrintDocument.PrinterSettings.Copies > mPrintDocument.PrinterSettings.MaximumCopies Then
					Dim lAntalKopier As Integer = mPrintDocument.PrinterSettings.Copies
					mPrintDocument.PrinterSettings.Copies = 1
					For i As Integer = 1 To lAntalKopier
						mPrintDocument.Print()
					Next
				Else
					mPrintDocument.Print()
				End If

			End If


			' Printed receipts are logged as CashReceipt. Skipped ones are logged as
			' NoPrintCashReceipt, but with the same receipt text, so the content is still
			' recorded.
			Log.WriteLog(LogTypeEnum.CashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
		Else
			Log.WriteLog(LogTypeEnum.NoPrintCashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
		End If

		' These run whether or not the receipt itself was printed.
		PrintReturnNote(Printer)

		PrintGiftcard(Printer)

	End Sub

	''' <summary>
	''' Records the receipt in the log as not printed, without any CleanCash call or printing.
	''' </summary>
	Public Sub LogCashReceipt()
		Log.WriteLog(LogTypeEnum.NoPrintCashReceipt, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
	End Sub

	''' <summary>The log entry of LogCashReceipt under the given log type (the services log a settled order so).</summary>
	Public Sub PrintCashLog(ByVal logType As LogTypeEnum)
		Log.WriteLog(logType, My.Computer.Name, My.User.Name, mOrder.ID, mOrder.Employee.ID, mOrder.Employee.Name, mOrder.Customer.ID, mOrder.Customer.CustomerNo, GetCashReceipt(LogTypeEnum.CashReceipt), mOrder.Amount, SelviFenGroup.MachineDtg.ID, True, Nothing)
	End Sub

	''' <summary>
	''' Shows the receipt in a preview window with printing turned off. There is no CleanCash call
	''' and no log entry.
	''' </summary>
	Public Sub PreviewCashOrder(ByVal Printer As String)
		mPrintDocument = New Printing.PrintDocument
		mPrintDocument.PrintController = New StandardPrintController
		If mSetup Is Nothing Then mSetup = New Setup
		If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
		If mSetup.LocalLogo IsNot Nothing Then
			mImage = mSetup.LocalLogo
		Else
			mImage = mSetup.Logo
		End If
		mPrintDocument.DocumentName = "Kassekvittering"
		mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
		mPayoutSignature = False
		' Cash orders preview as a copy with their receipt number. Other order types are marked as
		' not valid as a receipt.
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
		If Not mPrintDocument.PrinterSettings.IsValid Then _
			mPrintDocument.PrinterSettings.PrinterName = Nothing
		If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
			AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
			MakePrintLines()
		Else
			AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
		End If
		mPageCount = 0
		Using lPreviewDialog As New PrintPreviewDialog
			' The toolbar and print button are found by their internal control names in
			' PrintPreviewDialog, so that the preview cannot be sent to a printer.
			Dim lToolBar As System.Windows.Forms.ToolStrip = CType(lPreviewDialog.Controls.Item("ToolStrip1"), System.Windows.Forms.ToolStrip)
			lToolBar.Items.Item("PrintToolStripButton").Available = False
			lPreviewDialog.StartPosition = FormStartPosition.CenterScreen
			lPreviewDialog.Height = My.Computer.Screen.WorkingArea.Height
			lPreviewDialog.Width = 900
			lPreviewDialog.Name = "Kassekvittering"
			' Zoom 1 shows the page at full size. The width is set again after the document is
			' assigned so that it fits the rendered page plus a margin.
			lPreviewDialog.PrintPreviewControl.Zoom = 1
			lPreviewDialog.Document = mPrintDocument
			lPreviewDialog.Width = lPreviewDialog.PrintPreviewControl.PreferredSize.Width + 60
			lPreviewDialog.ShowDialog()
		End Using
	End Sub

	''' <summary>
	''' Renders the receipt to page images and wraps them in a PDF. Returns Nothing when no page was
	''' produced, and writes no log entry.
	''' </summary>
	Public Function GetCashOrderPdf(ByVal Printer As String) As C1PdfDocument
		mPrintDocument = New Printing.PrintDocument
		' PreviewPrintController captures each page as an image instead of sending it to a
		' printer. The images are collected once Print returns.
		Dim lPrintController = New PreviewPrintController
		mPrintDocument.PrintController = lPrintController
		If mSetup Is Nothing Then mSetup = New Setup
		If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
		If mSetup.LocalLogo IsNot Nothing Then
			mImage = mSetup.LocalLogo
		Else
			mImage = mSetup.Logo
		End If
		mPrintDocument.DocumentName = "Kassekvittering"
		mPayoutSignature = False
		' Cash orders get the electronic receipt titles and are marked as copies when an original
		' was logged. Other orders are exported as provisional receipts.
		If mOrder.OrderType = OrderType.Cash Then

			mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now))
			If mOrder.Amount < 0 Then
				mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ElectronicReturnReceipt", mCulture)
			Else
				mName = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ElectronicSalesReceipt", mCulture)
			End If
			mReceiptNo = SignatureLog.GetReceiptNo(mOrder)
			mNotValidAsReceipt = False
			mCopy = True
			If Log.ReadLog(Nothing, Nothing, New Integer() {LogTypeEnum.CashReceipt}, 0, String.Empty, 0, 0, String.Empty, Nothing, , mOrder.ID, Nothing, Nothing).Count = 0 Then
				mCopy = False
			End If
		Else
			mReceiptText = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.TempCashReceiptText, mOrder, Now)
			mName = "Foreløpig kvittering"
			mCopy = False
			mNotValidAsReceipt = True
		End If


		mPrintDocument.PrinterSettings.PrinterName = Printer
		If Not mPrintDocument.PrinterSettings.IsValid Then _
	mPrintDocument.PrinterSettings.PrinterName = Nothing
		If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
			AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
			MakePrintLines()
		Else
			AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
		End If
		mPageCount = 0
		mPrintDocument.Print()
		Dim lPageInfos() = lPrintController.GetPreviewPageInfo()
		If lPageInfos.Length > 0 Then
			' The PDF page size is taken from the printer's paper size. Each captured page image
			' is stretched over the whole PDF page.
			Dim lPdfDoc = New C1PdfDocument(New SizeF(mPrintDocument.DefaultPageSettings.PaperSize.Width, mPrintDocument.DefaultPageSettings.PaperSize.Height))
			lPdfDoc.FontType = FontTypeEnum.Embedded
			lPdfDoc.DrawImage(lPageInfos(0).Image, lPdfDoc.PageRectangle)
			' Every page after the first needs its own new PDF page before its image is drawn.
			For i As Integer = 1 To lPageInfos.Length - 1
				lPdfDoc.NewPage()
				lPdfDoc.DrawImage(lPageInfos(i).Image, lPdfDoc.PageRectangle)
			Next
			Return lPdfDoc
		End If
		Return Nothing

	End Function
End Class
