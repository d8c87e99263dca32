' Prints one reminder letter for one customer, over as many pages as its invoice list needs. The
' constructor sorts the invoices and fixes the printer, setup, fonts and culture, and OnBeginPrint
' resets the paging state. Each OnPrintPage measures column widths on the first page, draws the
' footer through PrintHelper to learn how low rows may go, then draws the header, address,
' optional barcode, reminder text, table heading and invoice rows from mCurrentItem until the next
' row won't fit.
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports System.Globalization

Public Class PrintReminder
	Inherits Printing.PrintDocument

#Region "Fields mLogReminderss "
	Private mLogReminders As LogReminders
#End Region


	Private mSmlFont As Font
	Private mStdFont As Font
	Private mBldFont As Font
	Private mLrgFont As Font
	Private mCenter As StringFormat
	Private mRight As StringFormat
	''' <summary>
	''' Feeds the Page label; reset in OnBeginPrint and raised once per page.
	''' </summary>
	Private mCurrentPageNo As Integer
	Private mSetup As Setup
	Private mSetupPrinting As SetupPrinting
	Private mCulture As CultureInfo
	Private mCustomer As Customer
	''' <summary>
	''' Index of the next invoice row; when a page ends it still points at the row that didn't
	''' fit, so the next page resumes there.
	''' </summary>
	Private mCurrentItem As Integer
	''' <summary>
	''' Widest measured text per column, filled on the first page; mInvoiceNoWidth at 0 marks
	''' the widths as not yet measured.
	''' </summary>
	Private mInvoiceNoWidth As Single
	Private mDueDateWidth As Single
	Private mBankWidth As Single
	Private mKidWidth As Single
	Private mAmountWidth As Single
	Private mInvoiceAmountWidth As Single
	''' <summary>
	''' True when any invoice's reminded Amount differs from its OrdersAmount, which adds an
	''' invoice-total column and payment lines.
	''' </summary>
	Private mPartlyPaidExists As Boolean
	Private mSpace As Single

	Public Sub New(LogReminders As LogReminders,
				   printer As String,
				   Optional setup As Setup = Nothing, Optional setupPrinting As SetupPrinting = Nothing)
		mLogReminders = LogReminders
		' Sorts ascending by the property the list names as its default sort, looked up by
		' name ignoring case.
		mLogReminders.Invoices.ApplySort(mLogReminders.Invoices.GetItemProperties(Nothing).Find(mLogReminders.Invoices.GetDefaultSort, True), System.ComponentModel.ListSortDirection.Ascending)
		If setup Is Nothing Then
			mSetup = New Setup()
		Else
			mSetup = setup
		End If

		If setupPrinting Is Nothing Then
			mSetupPrinting = New SetupPrinting()
		Else
			mSetupPrinting = setupPrinting
		End If

		' An explicit printer wins over the setup's printer; with both empty the document
		' keeps its default printer.
		If printer <> String.Empty Then
			PrinterSettings.PrinterName = printer
		ElseIf mSetup.Printer <> String.Empty Then
			PrinterSettings.PrinterName = mSetup.Printer
		End If
		If Not PrinterSettings.IsValid Then
			Throw New ComponentModel.WarningException("Ugyldig skriver:" & PrinterSettings.PrinterName)
		End If

		mSmlFont = PrintOrderDocument.GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)

		mStdFont = New Font("Calibri", 11, FontStyle.Regular)
		If mStdFont.Name <> "Calibri" Then
			mStdFont = New Font("Arial", 10, FontStyle.Regular)
		End If

		mBldFont = New Font("Calibri", 11, FontStyle.Bold)
		If mBldFont.Name <> "Calibri" Then
			mBldFont = New Font("Arial", 10, FontStyle.Bold)
		End If

		mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
		If mLrgFont.Name <> "Calibri" Then
			mLrgFont = New Font("Arial", 15, FontStyle.Regular)
		End If

		mCenter = New StringFormat
		mCenter.Alignment = StringAlignment.Center
		mCenter.FormatFlags = StringFormatFlags.NoWrap

		mRight = New StringFormat
		mRight.Alignment = StringAlignment.Far
		mRight.FormatFlags = 0

		' With OriginAtMargins the drawing origin sits at the top-left margin, so every
		' coordinate below is relative to the 40-unit margins and MarginBounds.Width is the
		' usable row width.
		DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
		OriginAtMargins = True

		mCulture = CultureInfo.GetCultureInfo(1044)
		mCustomer = New Customer(LogReminders.CustomerId)
	End Sub
	Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
		MyBase.OnBeginPrint(e)

		' Clearing mInvoiceNoWidth makes the next first page measure the column widths again.
		mCurrentPageNo = 0
		mCurrentItem = 0
		mInvoiceNoWidth = 0
	End Sub
	Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
		MyBase.OnPrintPage(e)

		' Measures every invoice once to size the columns; Amount fills the unpaid column and
		' OrdersAmount the invoice-total column.
		If mInvoiceNoWidth = 0 Then
			mBankWidth = e.Graphics.MeasureString(mSetup.BankAccount, mStdFont).Width
			mPartlyPaidExists = False
			For Each li As LogReminderInvoice In mLogReminders.Invoices
				Dim width As Single

				width = e.Graphics.MeasureString(li.Invoice.InvoiceNo, mStdFont).Width
				If width > mInvoiceNoWidth Then mInvoiceNoWidth = width

				width = e.Graphics.MeasureString(li.Invoice.FirstOrder.DueDate.Value.ToShortDateString, mStdFont).Width
				If width > mDueDateWidth Then mDueDateWidth = width

				width = e.Graphics.MeasureString(li.Invoice.FirstOrder.KidCode, mStdFont).Width
				If width > mKidWidth Then mKidWidth = width

				width = e.Graphics.MeasureString(li.Amount.ToString("n"), mStdFont).Width
				If width > mAmountWidth Then mAmountWidth = width

				width = e.Graphics.MeasureString(li.Invoice.OrdersAmount.ToString("n"), mStdFont).Width
				If width > mInvoiceAmountWidth Then mInvoiceAmountWidth = width

				If li.Amount <> li.Invoice.OrdersAmount Then
					mPartlyPaidExists = True
				End If
			Next

			' Leftover width is split evenly into one gap per column boundary: five columns
			' give four gaps, the total column adds one, and a KID column whose codes all
			' measure zero wide is dropped, removing one. For example, 747 wide with columns
			' of 50, 70, 90, 120 and 60 and no partial payments leaves 357, so each gap is
			' 89.25.
			mSpace = e.MarginBounds.Width - mInvoiceNoWidth - mDueDateWidth - mBankWidth - mKidWidth - mAmountWidth
			If mPartlyPaidExists Then
				mSpace -= mInvoiceAmountWidth
				If mKidWidth = 0 Then
					mSpace /= 4
				Else
					mSpace /= 5
				End If
			Else
				If mKidWidth = 0 Then
					mSpace /= 3
				Else
					mSpace /= 4
				End If
			End If
		End If

		mCurrentPageNo += 1

		If PrintController.IsPreview Then
			e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
		End If


		' The footer is drawn first because its top limits the rows; that limit is also held
		' to the bottom margin.
		Dim maxY As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, mCulture)
		If e.MarginBounds.Height < maxY Then
			maxY = e.MarginBounds.Height
		End If

		Dim y As Single = 10
		If mSetup.Logo Is Nothing Then
			e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, y)
		Else
			' The logo gets 80 units of height with width kept in proportion, capped at 260
			' wide with the height rescaled; a 400×100 logo would be 320 wide, so it becomes
			' 260 by 65.
			Dim height As Integer = 80
			Dim width As Integer = height * mSetup.Logo.Width / mSetup.Logo.Height
			If width > 260 Then
				width = 260
				height = width * mSetup.Logo.Height / mSetup.Logo.Width
			End If
			Dim xpos As Integer = 0
			e.Graphics.DrawImage(mSetup.Logo, New RectangleF(xpos, y, width, height))
		End If
		e.Graphics.DrawString(SetupReminders.GetName(mLogReminders.ReminderNo), mLrgFont, Brushes.Black, 400, y)
		y += mLrgFont.GetHeight(e.Graphics)
		e.Graphics.DrawString(mLogReminders.PrintDate.ToLongDateString, mStdFont, Brushes.Black, 400, y)
		' The address block has a fixed position: the customer number line ends at y 120 and
		' the address follows below it.
		y = 120 - mStdFont.GetHeight(e.Graphics)
		e.Graphics.DrawString(mCustomer.CustomerNo, mStdFont, Brushes.Black, 19, y)
		y += mStdFont.GetHeight(e.Graphics)

		' The barcode text is "2", the subscription number padded to four digits, the service
		' level, "0" and the customer number; subscription 12, level 3 and customer 5001 give
		' "20012305001".
		If mSetupPrinting.EASubscriptionNo > 0 Then
			e.Graphics.DrawImage(My.Resources.EA, 19, y, 59.05512F, 31.496063F)

			' For high or custom resolutions that are not a whole multiple of 100, the barcode
			' is built at DpiX/100 times its size and its position is scaled back. For
			' example, DpiX 360 rounds to factor 4, which places it at about x 94 rather than
			' 85.
			If (e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom Or
				e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.High) AndAlso
				((e.PageSettings.PrinterResolution.X Mod 100) <> 0) Then
				Dim factor As Integer = e.Graphics.DpiX / 100
				Dim codeBitMap As Bitmap = PELLANOR.Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mCustomer.CustomerNo, 31, factor)
				codeBitMap.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
				e.Graphics.DrawImage(codeBitMap, New Point(100 / e.Graphics.DpiX * 85 * factor, 100 / e.Graphics.DpiY * (y + 9) * factor))
			Else
				e.Graphics.DrawImage(PELLANOR.Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mCustomer.CustomerNo, 31, 1), 85, y + 9)
			End If

			y += 32
		End If

		e.Graphics.DrawString(mCustomer.Name, mStdFont, Brushes.Black, 19, y)
		y += mStdFont.GetHeight(e.Graphics)
		If mCustomer.ContactOnInvoice AndAlso mCustomer.Contact <> String.Empty Then
			e.Graphics.DrawString("V/" & mCustomer.Contact, mStdFont, Brushes.Black, 19, y)
			y += mStdFont.GetHeight(e.Graphics)
		End If
		e.Graphics.DrawString(mCustomer.MailingAddress, mStdFont, Brushes.Black, 19, y)
		y += mStdFont.GetHeight(e.Graphics)
		If mCustomer.MailingAddress2 <> String.Empty Then
			e.Graphics.DrawString(mCustomer.MailingAddress2, mStdFont, Brushes.Black, 19, y)
			y += mStdFont.GetHeight(e.Graphics)
		End If
		e.Graphics.DrawString(mCustomer.MailingZip & "  " & mCustomer.MailingCity, mStdFont, Brushes.Black, 19, y)
		y += mStdFont.GetHeight(e.Graphics)
		e.Graphics.DrawString(mCustomer.MailingCountry.Name, mStdFont, Brushes.Black, 19, y)

		' The page number and rule sit at a fixed y of 235 on every page, with the number
		' right-aligned in a 120-wide box at the right margin.
		y = 235
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", mCulture) & " " & mCurrentPageNo, mSmlFont, Brushes.Black, New RectangleF(e.MarginBounds.Width - 120, y, 120, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
		y += mSmlFont.GetHeight(e.Graphics)
		e.Graphics.DrawLine(Pens.Black, 0, y, e.MarginBounds.Width, y)

		y += 15
		' The reminder text is measured wrapped to the row width and drawn in a box of that
		' size, offset by half the leftover width to center it.
		Dim sizeF As SizeF = e.Graphics.MeasureString(SetupReminders.GetText(mLogReminders.ReminderNo), mStdFont, e.MarginBounds.Width)
		e.Graphics.DrawString(SetupReminders.GetText(mLogReminders.ReminderNo), mStdFont, Brushes.Black, New RectangleF(New Point((e.MarginBounds.Width - sizeF.Width) / 2, y), sizeF))
		y += sizeF.Height + 15
		e.Graphics.DrawLine(Pens.Black, 0, y, e.MarginBounds.Width, y)

		y += 1
		e.Graphics.FillRectangle(Brushes.Beige, 0, y, e.MarginBounds.Width, mStdFont.GetHeight(e.Graphics))
		Dim x As Single = 0

		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("InvoiceNo", mCulture), mStdFont, Brushes.Black, 0, y)
		x += mInvoiceNoWidth + mSpace
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DueDate", mCulture), mStdFont, Brushes.Black, x, y)
		x += mDueDateWidth + mSpace
		e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BankAcc", mCulture), mStdFont, Brushes.Black, x, y)
		x += mBankWidth + mSpace
		If mKidWidth > 0 Then
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("KIDCode", mCulture), mStdFont, Brushes.Black, x, y)
			x += mKidWidth + mSpace
		End If
		If mPartlyPaidExists Then
			' Heading boxes start 70 units left of their column and end at its right edge, so
			' right-aligned labels wider than the amounts extend leftward and still line up
			' with the values.
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mCulture), mStdFont, Brushes.Black, New RectangleF(x - 70, y, mInvoiceAmountWidth + 70, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
			x += mInvoiceAmountWidth + mSpace
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnpaidAmount", mCulture), mStdFont, Brushes.Black, New RectangleF(x - 70, y, mAmountWidth + 70, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
		Else
			' Without partial payments every Amount equals its OrdersAmount, so the total
			' width used for this label box matches the amount column.
			e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mCulture), mStdFont, Brushes.Black, New RectangleF(x - 70, y, mInvoiceAmountWidth + 70, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
		End If
		y += mStdFont.GetHeight(e.Graphics) + 3
		e.Graphics.DrawLine(Pens.Black, 0, y, e.MarginBounds.Width, y)
		While mCurrentItem < mLogReminders.Invoices.Count
			' A row fits only together with its payment lines: one standard line plus one
			' small line per payment. With y at 1000, heights of 18 and 15 and two payments,
			' the row needs 1048; past a limit of 1040 the page ends and mCurrentItem stays on
			' this invoice.
			If mLogReminders.Invoices(mCurrentItem).Amount <> mLogReminders.Invoices(mCurrentItem).Invoice.OrdersAmount Then
				If y + mStdFont.GetHeight(e.Graphics) + mSmlFont.GetHeight(e.Graphics) * mLogReminders.Invoices(mCurrentItem).Invoice.Payments.Count > maxY Then
					e.HasMorePages = True
					Return
				End If
			ElseIf y + mStdFont.GetHeight(e.Graphics) > maxY Then
				e.HasMorePages = True
				Return
			End If

			' Odd rows get a grey band, and their payment lines are shaded the same way so the
			' invoice reads as one block.
			If mCurrentItem Mod 2 <> 0 Then
				e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, e.MarginBounds.Width, mStdFont.GetHeight(e.Graphics))
			End If

			x = 0
			e.Graphics.DrawString(mLogReminders.Invoices(mCurrentItem).Invoice.InvoiceNo, mStdFont, Brushes.Black, x, y)
			x += mInvoiceNoWidth + mSpace
			e.Graphics.DrawString(mLogReminders.Invoices(mCurrentItem).Invoice.FirstOrder.DueDate.Value.ToShortDateString, mStdFont, Brushes.Black, x, y)
			x += mDueDateWidth + mSpace
			e.Graphics.DrawString(mSetup.BankAccount, mStdFont, Brushes.Black, x, y)
			x += mBankWidth + mSpace
			If mKidWidth > 0 Then
				e.Graphics.DrawString(mLogReminders.Invoices(mCurrentItem).Invoice.FirstOrder.KidCode, mStdFont, Brushes.Black, x, y)
				x += mKidWidth + mSpace
			End If
			If mPartlyPaidExists Then
				e.Graphics.DrawString(mLogReminders.Invoices(mCurrentItem).Invoice.OrdersAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(x, y, mInvoiceAmountWidth, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
				x += mInvoiceAmountWidth + mSpace
			End If
			e.Graphics.DrawString(mLogReminders.Invoices(mCurrentItem).Amount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(x, y, mAmountWidth, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
			y += mStdFont.GetHeight(e.Graphics)

			If mLogReminders.Invoices(mCurrentItem).Amount <> mLogReminders.Invoices(mCurrentItem).Invoice.OrdersAmount Then
				For Each ip As InvoicePayment In mLogReminders.Invoices(mCurrentItem).Invoice.Payments
					If mCurrentItem Mod 2 <> 0 Then
						e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, e.MarginBounds.Width, mSmlFont.GetHeight(e.Graphics))
					End If

					' x lands on the invoice-total column, which exists here because this row
					' is partly paid. The payment description is right-aligned in the area
					' before that column.
					x = mInvoiceNoWidth + mSpace
					x += mDueDateWidth + mSpace
					x += mBankWidth + mSpace
					If mKidWidth > 0 Then x += mKidWidth + mSpace

					' Cash payments print without a reference; the type's text comes from the
					' type converter for InvoicePaymentType.
					Select Case ip.PaymentType
						Case Is = InvoicePaymentType.Cash
							e.Graphics.DrawString($"{ip.DateTime.ToShortDateString} {TypeDescriptor.GetConverter(GetType(InvoicePaymentType)).ConvertToString(ip.PaymentType)}", mSmlFont, Brushes.Black, New RectangleF(0, y, x - mSpace, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
						Case Else
							e.Graphics.DrawString($"{ip.DateTime.ToShortDateString} {TypeDescriptor.GetConverter(GetType(InvoicePaymentType)).ConvertToString(ip.PaymentType)} ({ip.Reference})", mSmlFont, Brushes.Black, New RectangleF(0, y, x - mSpace, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
					End Select
					' Negated so payments read as deductions under the invoice total.
					e.Graphics.DrawString((-ip.Amount).ToString("n"), mSmlFont, Brushes.Black, New RectangleF(x, y, mInvoiceAmountWidth, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
					y += mSmlFont.GetHeight(e.Graphics)
				Next
			End If
			' Invoices are separated by 5 units. When the loop ends, HasMorePages stays unset
			' and printing stops.
			y += 5
			mCurrentItem += 1
		End While

	End Sub

End Class
