' Renders a payment reminder for one customer as a printed document. The constructor picks the
' printer, fonts, alignments and margins and sorts the reminder's invoices, OnBeginPrint resets
' the paging state, and OnPrintPage draws each page. The first page call measures every invoice's
' column texts once and spreads the leftover width evenly between the columns, and later pages
' reuse those widths. Each page repeats the header, customer address and column headings, then
' draws invoice rows from mCurrentItem until the next row would cross the footer, setting
' HasMorePages so the next call resumes at that row.
Imports System.ComponentModel
''' <summary>Print a reminder</summary>
Public Class PrintReminder
  Inherits Printing.PrintDocument
  Private mLogReminders As LogReminders
  Private mSmlFont As Font
  Private mStdFont As Font
  Private mBldFont As Font
  Private mLrgFont As Font
  Private mCenter As StringFormat
  Private mRight As StringFormat
  Private mCurrentPageNo As Integer
  Private mSetup As Setup
  Private mSetupPrinting As SetupPrinting
  Private mCulture As Globalization.CultureInfo
  Private mCustomer As Customer
  ''' <summary>
  ''' Index of the next invoice row to draw; it survives between OnPrintPage calls so a new page
  ''' resumes where the previous one stopped.
  ''' </summary>
  Private mCurrentItem As Integer
  ''' <summary>
  ''' Widest measured text per column, in page units; mInvoiceNoWidth also serves as the flag that
  ''' measuring is done, since OnBeginPrint sets it to zero.
  ''' </summary>
  Private mInvoiceNoWidth As Single
  Private mDueDateWidth As Single
  Private mBankWidth As Single
  Private mKidWidth As Single
  Private mAmountWidth As Single
  Private mInvoiceAmountWidth As Single
  ''' <summary>
  ''' True when any invoice's reminded amount differs from its order total, which adds an
  ''' invoice-amount column and payment lines under such rows.
  ''' </summary>
  Private mPartlyPaidExists As Boolean
  ''' <summary>
  ''' Equal gap placed after each column except the last, computed once per print job.
  ''' </summary>
  Private mSpace As Single
  ''' <summary>Initiates a new instance of the PrintReminder class</summary>
  ''' <param name="LogReminders">The reminders to print</param>
  Public Sub New(LogReminders As LogReminders, printer As String, Optional setup As Setup = Nothing, Optional setupPrinting As SetupPrinting = Nothing)
    MyBase.New()
    Me.mLogReminders = LogReminders
    ' Sorts the invoices ascending on the list's default sort property so rows print in that
    ' order.
    Me.mLogReminders.Invoices.ApplySort(Me.mLogReminders.Invoices.GetItemProperties(Nothing).Find(Me.mLogReminders.Invoices.GetDefaultSort, True), ListSortDirection.Ascending)
    If setup Is Nothing Then
      Me.mSetup = New Setup
    Else
      Me.mSetup = setup
    End If
    If setupPrinting Is Nothing Then
      mSetupPrinting = New SetupPrinting
    Else
      mSetupPrinting = setupPrinting
    End If
    ' Printer choice: the explicit argument wins, then the setup's printer, otherwise the system
    ' default printer stays selected.
    If printer <> String.Empty Then
      Me.PrinterSettings.PrinterName = printer
    ElseIf mSetup.Printer <> String.Empty Then
      Me.PrinterSettings.PrinterName = mSetup.Printer
    End If
    ' Fails here with a WarningException instead of when printing starts.
    If Not Me.PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver:" & Me.PrinterSettings.PrinterName)
    mSmlFont = PrintOrderDocument.GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
    ' Font returns a substitute when Calibri is not installed, so a different Name means falling
    ' back to Arial one point smaller.
    mStdFont = New Font("Calibri", 11, FontStyle.Regular)
    If mStdFont.Name <> "Calibri" Then mStdFont = New Font("Arial", 10, FontStyle.Regular)
    mBldFont = New Font("Calibri", 11, FontStyle.Bold)
    If mBldFont.Name <> "Calibri" Then mBldFont = New Font("Arial", 10, FontStyle.Bold)
    mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
    If mLrgFont.Name <> "Calibri" Then mLrgFont = New Font("Arial", 15, FontStyle.Regular)
    mCenter = New StringFormat
    mCenter.Alignment = StringAlignment.Center
    mCenter.FormatFlags = StringFormatFlags.NoWrap
    mRight = New StringFormat
    mRight.Alignment = StringAlignment.Far
    mRight.FormatFlags = 0
    ' Margins are in hundredths of an inch; with OriginAtMargins the drawing origin sits at the
    ' top-left margin, which is why coordinates below start at 0 and run to MarginBounds.Width.
    Me.DefaultPageSettings.Margins = New Printing.Margins(40, 40, 40, 40)
    Me.OriginAtMargins = True
    mCulture = Globalization.CultureInfo.GetCultureInfo(1044)
    mCustomer = New Customer(LogReminders.CustomerId)
  End Sub
  ''' <summary>Do work prior to printing</summary>
  Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
    MyBase.OnBeginPrint(e)
    ' Resetting these lets the same document be printed or previewed again: paging restarts at
    ' item 0, and the zero width makes the first page remeasure the columns.
    Me.mCurrentPageNo = 0
    Me.mCurrentItem = 0
    Me.mInvoiceNoWidth = 0
  End Sub
  ''' <summary>Measure sizes to be used for multiple pages</summary>
  Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    MyBase.OnPrintPage(e)
    ' Measuring happens on the first page only, because it needs a Graphics from the print event;
    ' every row must fit the same column widths on all pages.
    If mInvoiceNoWidth = 0 Then
      mBankWidth = e.Graphics.MeasureString(mSetup.BankAccount, mStdFont).Width
      mPartlyPaidExists = False
      For Each Item As LogReminderInvoice In mLogReminders.Invoices
        Dim w = e.Graphics.MeasureString(Item.Invoice.InvoiceNo, mStdFont).Width
        If w > mInvoiceNoWidth Then mInvoiceNoWidth = w
        w = e.Graphics.MeasureString(Item.Invoice.FirstOrder.DueDate.Value.ToShortDateString, mStdFont).Width
        If w > mDueDateWidth Then mDueDateWidth = w
        w = e.Graphics.MeasureString(Item.Invoice.FirstOrder.KidCode, mStdFont).Width
        If w > mKidWidth Then mKidWidth = w
        w = e.Graphics.MeasureString(Item.Amount.ToString("n"), mStdFont).Width
        If w > mAmountWidth Then mAmountWidth = w
        w = e.Graphics.MeasureString(Item.Invoice.OrdersAmount.ToString("n"), mStdFont).Width
        If w > mInvoiceAmountWidth Then mInvoiceAmountWidth = w
        ' Any row whose reminded amount differs from its invoice's order total switches on the
        ' extra column for the whole document.
        If Item.Amount <> Item.Invoice.OrdersAmount Then mPartlyPaidExists = True
      Next
      ' Leftover width is shared among the gaps between columns. The columns are invoice no., due
      ' date, bank account, optional KID and amount, plus invoice amount when partly paid, and
      ' there is one gap fewer than there are columns. Example: width 747 and columns
      ' 60+70+100+0+80 with no KID and no partial payment give 437/3, about 145.7 per gap.
      mSpace = e.MarginBounds.Width - mInvoiceNoWidth - mDueDateWidth - mBankWidth - mKidWidth - mAmountWidth
      If mPartlyPaidExists Then
        mSpace -= mInvoiceAmountWidth
        If mKidWidth = 0 Then mSpace /= 4 Else mSpace /= 5
      Else
        If mKidWidth = 0 Then mSpace /= 3 Else mSpace /= 4
      End If
    End If
    mCurrentPageNo += 1
    ' In preview the origin is shifted by the printer's hard margins, so the preview image is
    ' offset the same way as the printed page.
    If Me.PrintController.IsPreview Then e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
    ' The footer is drawn first and returns the y where it begins; rows must stop above it, and
    ' that value is clamped to the margin height.
    Dim bottomY = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, mCulture)
    If e.MarginBounds.Height < bottomY Then bottomY = e.MarginBounds.Height
    Dim y As Single = 10
    If mSetup.Logo Is Nothing Then
      e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, y)
    Else
      ' The logo is scaled to 80 units high keeping its aspect ratio, but capped at 260 wide; e.g.
      ' a 1000x200 logo would be 400 wide, so it becomes 260x52.
      Dim h As Integer = 80
      Dim w As Integer = CInt((h * mSetup.Logo.Width) / mSetup.Logo.Height)
      If w > 260 Then
        w = 260
        h = CInt((w * mSetup.Logo.Height) / mSetup.Logo.Width)
      End If
      Dim logoX As Integer = 0
      e.Graphics.DrawImage(mSetup.Logo, New RectangleF(logoX, y, w, h))
    End If
    Dim stringSize As SizeF
    e.Graphics.DrawString(SetupReminders.GetName(mLogReminders.ReminderNo), mLrgFont, Brushes.Black, 400, y)
    y += mLrgFont.GetHeight(e.Graphics)
    e.Graphics.DrawString(mLogReminders.PrintDate.ToLongDateString, mStdFont, Brushes.Black, 400, y)
    ' Jumps to a fixed position so the customer block starts at the same height whatever the
    ' header heights; the customer number sits one line above 120.
    y = 120 - mStdFont.GetHeight(e.Graphics)
    e.Graphics.DrawString(mCustomer.CustomerNo, mStdFont, Brushes.Black, 19, y)
    y += mStdFont.GetHeight(e.Graphics)
    ' Only when a subscription number is set is an image plus a Code 128 barcode drawn, built from
    ' the subscription number padded to four digits, the service level and the customer number; 32
    ' units are reserved for it.
    If mSetupPrinting.EASubscriptionNo > 0 Then
      e.Graphics.DrawImage(My.Resources.EA, 19.0F, y, 59.05512F, 31.496063F)
      ' With a custom printer resolution not divisible by 100, the bars are widened to DpiX/100
      ' pixels and the bitmap takes the device resolution, and the position is scaled by the same
      ' factor so it lands near 85, y+9 as in the plain branch.
      If e.PageSettings.PrinterResolution.Kind = Printing.PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
        Dim b As Integer = CInt(e.Graphics.DpiX / 100)
        Dim bmp As Bitmap = PELLANOR.Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mCustomer.CustomerNo, 31, b, False, False)
        bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
        e.Graphics.DrawImage(bmp, New PointF(100 / e.Graphics.DpiX * 85 * b, 100 / e.Graphics.DpiY * (y + 9) * b))
      Else
        e.Graphics.DrawImage(PELLANOR.Code128.GetCode128("2" & mSetupPrinting.EASubscriptionNo.ToString("0000") & mSetupPrinting.EAServiceLevel & "0" & mCustomer.CustomerNo, 31, 1, False, False), 85.0F, y + 9)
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
    ' A fixed y keeps the page number, rule and reminder text at the same place on every page,
    ' below the address block.
    y = 235
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Page", mCulture) & " " & mCurrentPageNo, mSmlFont, Brushes.Black, New RectangleF(e.MarginBounds.Width - 120, y, 120, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
    y += mSmlFont.GetHeight(e.Graphics)
    e.Graphics.DrawLine(Pens.Black, 0, y, e.MarginBounds.Width, y)
    y += 15
    ' The reminder text is measured wrapped to the printable width and drawn centred horizontally
    ' in a box of exactly that size.
    stringSize = e.Graphics.MeasureString(SetupReminders.GetText(mLogReminders.ReminderNo), mStdFont, e.MarginBounds.Width)
    e.Graphics.DrawString(SetupReminders.GetText(mLogReminders.ReminderNo), mStdFont, Brushes.Black, New RectangleF(New Point(CInt((e.MarginBounds.Width - stringSize.Width) / 2), CInt(y)), stringSize))
    y += stringSize.Height + 15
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
      ' Headings are right-aligned in boxes that start 70 units left of the column, so they line
      ' up with the right-aligned amounts below even when wider than the numbers.
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mCulture), mStdFont, Brushes.Black, New RectangleF(x - 70, y, mInvoiceAmountWidth + 70, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
      x += mInvoiceAmountWidth + mSpace
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnpaidAmount", mCulture), mStdFont, Brushes.Black, New RectangleF(x - 70, y, mAmountWidth + 70, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
    Else
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", mCulture), mStdFont, Brushes.Black, New RectangleF(x - 70, y, mInvoiceAmountWidth + 70, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
    End If
    y += mStdFont.GetHeight(e.Graphics) + 3
    e.Graphics.DrawLine(Pens.Black, 0, y, e.MarginBounds.Width, y)
    ' Each pass first checks that the whole row, including its payment lines, fits above bottomY;
    ' if not, it ends the page without advancing mCurrentItem, so the same invoice starts the next
    ' page.
    While mCurrentItem < mLogReminders.Invoices.Count
      If mLogReminders.Invoices(mCurrentItem).Amount <> mLogReminders.Invoices(mCurrentItem).Invoice.OrdersAmount Then
        If y + mStdFont.GetHeight(e.Graphics) + mSmlFont.GetHeight(e.Graphics) * mLogReminders.Invoices(mCurrentItem).Invoice.Payments.Count > bottomY Then
          e.HasMorePages = True
          Exit Sub
        End If
      Else
        If y + mStdFont.GetHeight(e.Graphics) > bottomY Then
          'Print skal ligge et det ufylte plassen, så ingen faktura splittes over to sider
          e.HasMorePages = True
          Exit Sub
        End If
      End If
      ' Odd rows get a grey band, and their payment lines are shaded too so an invoice reads as
      ' one block.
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
        For Each payment As InvoicePayment In mLogReminders.Invoices(mCurrentItem).Invoice.Payments
          If mCurrentItem Mod 2 <> 0 Then
            e.Graphics.FillRectangle(Brushes.Gainsboro, 0, y, e.MarginBounds.Width, mSmlFont.GetHeight(e.Graphics))
          End If
          ' Payment lines skip the first columns: x is set to where the invoice-amount column
          ' begins, the description is right-aligned to end one gap earlier, and the payment is
          ' shown negated under the invoice amount.
          x = mInvoiceNoWidth + mSpace
          x += mDueDateWidth + mSpace
          x += mBankWidth + mSpace
          If mKidWidth > 0 Then x += mKidWidth + mSpace
          ' Cash payments show only date and type; other types also show their reference in
          ' brackets.
          Select Case payment.PaymentType
            Case InvoicePaymentType.Cash
              e.Graphics.DrawString(String.Format("{0} {1}", payment.DateTime.ToShortDateString, ComponentModel.TypeDescriptor.GetConverter(GetType(InvoicePaymentType)).ConvertToString(payment.PaymentType)), mSmlFont, Brushes.Black, New RectangleF(0, y, x - mSpace, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
            Case Else
              e.Graphics.DrawString(String.Format("{0} {1} ({2})", payment.DateTime.ToShortDateString, ComponentModel.TypeDescriptor.GetConverter(GetType(InvoicePaymentType)).ConvertToString(payment.PaymentType), payment.Reference), mSmlFont, Brushes.Black, New RectangleF(0, y, x - mSpace, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
          End Select
          e.Graphics.DrawString((-payment.Amount).ToString("n"), mSmlFont, Brushes.Black, New RectangleF(x, y, mInvoiceAmountWidth, mSmlFont.GetHeight(e.Graphics)), PrintHelper.Right)
          y += mSmlFont.GetHeight(e.Graphics)
        Next
      End If
      ' Adds 5 units of spacing between invoices.
      y += 5
      mCurrentItem += 1
    End While
  End Sub
End Class
