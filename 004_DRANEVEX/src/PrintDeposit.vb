' Prints a deposit receipt and then logs it as text. Print chooses the output. If no printer is
' named, or the shared cash printer is named, and the OPOS printer is active, CashReciept_OPOS
' builds one text block for the receipt station. Otherwise a PrintDocument is created, and its
' PrintPage event goes to CashReciept_PrintPage when the printable area is under 500 hundredths of
' an inch wide, or to CashRecieptA4_PrintPage when it is wider. When printing returns,
' GetLogReceipt rebuilds the text for the log. All renderers read the setup objects and logo that
' Print loads into fields, so Print must run first.
Imports System.ComponentModel
Imports System.Text
Imports PELLANOR

Public Class PrintDeposit
	''' <summary>
	''' Copy count for the PrintDocument path only; values of 0 or 1 leave the driver setting alone,
	''' and the OPOS path ignores it.
	''' </summary>
	Private mCopies As Integer
	''' <summary>
	''' Must be set before Print, since every renderer and the log call read its customer, employee,
	''' amount and payments.
	''' </summary>
	Private mDeposit As Deposit
	''' <summary>
	''' Created on the first Print call and reused by later calls on the same instance; supplies the
	''' shop details and logo.
	''' </summary>
	Private mSetup As Setup
	''' <summary>
	''' Also created in Print when it is still Nothing; its ReceiptText is the common footer added
	''' to every layout and to the log text.
	''' </summary>
	Private mSetupPrinting As SetupPrinting
	''' <summary>
	''' Filled from mSetup.Logo in Print; only the A4 handler draws from this field, and the narrow
	''' handler reads mSetup.Logo again.
	''' </summary>
	Private mImage As Image

	Private mCurrentLine As Integer
	''' <summary>
	''' Reset in Print and raised once per PrintPage call; no handler sets HasMorePages, so each
	''' document prints as a single page.
	''' </summary>
	Private mPageCount As Integer
	''' <summary>
	''' A new document is made on each non-OPOS Print, so handlers added by earlier calls are not
	''' attached to it.
	''' </summary>
	Private mPrintDocument As Printing.PrintDocument

	Property Copies() As Integer
		Set(ByVal value As Integer)
			mCopies = value
		End Set
		Get
			Return mCopies
		End Get
	End Property

	Property Deposit() As Deposit
		Set(ByVal value As Deposit)
			mDeposit = value
		End Set
		Get
			Return mDeposit
		End Get
	End Property

	''' <summary>
	''' VB compares Nothing as equal to an empty string, so a Nothing Printer acts like "": it takes
	''' the OPOS path when that printer is active and otherwise keeps the default Windows printer.
	''' </summary>
	Public Sub Print(ByVal Printer As String)
        If mSetup Is Nothing Then
            mSetup = New Setup()
        End If
        If mSetupPrinting Is Nothing Then
            mSetupPrinting = New SetupPrinting()
        End If

        mImage = mSetup.Logo

        ' Example: Printer = "" with OposPrinter.IsActive False falls through to the PrintDocument
        ' path on the default printer; any other named printer always does.
        If (String.IsNullOrWhiteSpace(Printer) OrElse Printer = Setup.SharedCashPrinter) AndAlso OposPrinter.IsActive Then
            CashReciept_OPOS(OposPrinter.Printer)
        Else
            mPrintDocument = New System.Drawing.Printing.PrintDocument()
            mPrintDocument.DocumentName = "Betalingskvittering"
            If Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = Printer
            ' Thrown before anything prints and before WriteLog runs, so an invalid printer name
            ' leaves no log row.
            If mPrintDocument.PrinterSettings.IsValid = False Then Throw New WarningException("Ugyldig skriver")
            ' The narrowing to Short throws OverflowException above 32767 under VB's default
            ' overflow checking.
            If mCopies > 1 Then mPrintDocument.PrinterSettings.Copies = CType(mCopies, Short)
            ' PrintableArea is in hundredths of an inch, so under 500 means a printable width
            ' under five inches; A4 paper, about 827 wide less hardware margins, takes the page
            ' layout.
            If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
                AddHandler mPrintDocument.PrintPage, New System.Drawing.Printing.PrintPageEventHandler(AddressOf CashReciept_PrintPage)
            Else
                AddHandler mPrintDocument.PrintPage, New System.Drawing.Printing.PrintPageEventHandler(AddressOf CashRecieptA4_PrintPage)
            End If
            mPageCount = 0

            ' Printing runs on this thread and raises PrintPage, so the log below is written only
            ' after the page has been rendered.
            mPrintDocument.Print()
        End If

        ' GetLogReceipt builds its own plain-text copy rather than reusing what was printed, so a
        ' change to a layout must also be made there for the log to match.
        WriteLog(LogTypeEnum.DepositReceipt, My.Computer.Name, My.User.Name, mDeposit.ID, mDeposit.Employee.ID, mDeposit.Employee.Name, mDeposit.Customer.ID, mDeposit.Customer.CustomerNo, GetLogReceipt(), mDeposit.Amount, SelviFenGroup.GetCurrentDtg(mDeposit.Employee).ID, True, Nothing)
	End Sub

	''' <summary>
	''' Follows the narrow layout's fields but leaves out Name2 and the logo, stamps the current
	''' time rather than DepositDate, and joins the lines with vbNewLine.
	''' </summary>
	Private Function GetLogReceipt() As String
		Dim Lines As New List(Of String)
        Lines.Add(mSetup.Name)
        Lines.Add(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity)
        Lines.Add("Tlf: " & mSetup.Telephone & " Faks: " & mSetup.Telefax)
        Lines.Add("Org.nr: " & mSetup.CompanyNo)
		Lines.Add("Innbetaling")
		Lines.Add(StrDup(40, "-"))
		Lines.Add("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"))
		Lines.Add("Kunde:" & mDeposit.Customer.Name)
		Lines.Add("Selger: " & mDeposit.Employee.Name)
        Lines.Add(StrDup(40, "-"))
		Lines.Add("Beskrivelse: " & mDeposit.Description)
        Lines.Add("Beløp: " & mDeposit.Amount)
		Lines.Add("FakturaNr: " & mDeposit.InvoiceNo)
        Lines.Add("KID: " & mDeposit.Kid)
        Lines.Add(StrDup(40, "-"))
        Lines.Add("Totalt " & mDeposit.Amount.ToString("n"))

        ' Sorts the deposit's own Payments list, descending by DepositPaymentType; the narrow and
        ' OPOS renderers repeat the same sort before listing payments.
        mDeposit.Payments.ApplySort(TypeDescriptor.GetProperties(GetType(DepositPayment)).Find("DepositPaymentType", False), ListSortDirection.Descending)

        ' Remaining starts at minus the amount and adds each payment, ending as paid minus owed.
        ' Example: amount 450 with payments 200 and 300 gives -450 + 200 + 300 = 50, printed as
        ' change; an exact or short payment leaves 0 or less and no change line.
        Dim Remaining As Decimal = -mDeposit.Amount
        For Each DepositPayment As DepositPayment In mDeposit.Payments
            Lines.Add(DepositPayment.Name & " " & DepositPayment.Amount.ToString("n"))
            Remaining += DepositPayment.Amount
        Next
        If Remaining > 0 Then
            Lines.Add("Tilbake " & Remaining.ToString("n"))
        End If

        ' The footer is added as one entry even when it holds line breaks, whereas the narrow
        ' layout splits it on vbCrLf.
        Lines.Add(Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mDeposit, mDeposit.DepositDate))
        If mDeposit.ReceiptText <> String.Empty Then Lines.Add(mDeposit.ReceiptText)

        Return Join(Lines.ToArray, vbNewLine)
    End Function

    ''' <summary>
    ''' Draws on a fixed column 280 units wide from the left edge. T is the running top, and each
    ''' block adds its own height after drawing, so the blocks depend on their order.
    ''' </summary>
    Private Sub CashReciept_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim Font As New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
        Dim BFont As New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold)
        Dim Content As New Dictionary(Of Decimal, Decimal)
        Dim ImageHeight As Integer
        Dim ImageWidth As Integer
        Dim ImageX As Integer

        Dim Image As Image = mSetup.Logo

        Dim CenterAlign As New System.Drawing.StringFormat
        CenterAlign.Alignment = System.Drawing.StringAlignment.Center
        CenterAlign.FormatFlags = System.Drawing.StringFormatFlags.NoWrap

        Dim RightAlign As New System.Drawing.StringFormat
        RightAlign.Alignment = System.Drawing.StringAlignment.Far
        RightAlign.FormatFlags = 0

        Dim LargeFont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
        Dim NoteFont As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)

        Dim L As Integer = 0
        Dim T As Integer = 0
        Dim W As Integer = 280
        Dim H As Integer = 80
        mPageCount += 1

        ' The logo is fitted to 80 high with its aspect kept, and refitted to 260 wide if that
        ' makes it wider than 280. Example: a 400 x 100 logo gives 320 wide, so it becomes 260 x
        ' 65, and ImageX = 140 - 130 = 10 centres it.
        If Image IsNot Nothing Then
            ImageHeight = H
            ImageWidth = CInt(ImageHeight * Image.Width / Image.Height)
            If ImageWidth > 280 Then
                ImageWidth = 260
                ImageHeight = CInt(ImageWidth * Image.Height / Image.Width)
            End If

            ImageX = CInt((W - L) / 2 - ImageWidth / 2 + L)
            e.Graphics.DrawImage(Image, New System.Drawing.RectangleF(ImageX, T, ImageWidth, ImageHeight))
            T += ImageHeight
        End If

        e.Graphics.DrawString(mSetup.Name, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, Font.Height), CenterAlign)
        T += Font.Height

        If mSetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(mSetup.Name2, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, Font.Height), CenterAlign)
            T += Font.Height
        End If

        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, Font.Height), CenterAlign)
        T += Font.Height

        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Faks: " & mSetup.Telefax, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, Font.Height), CenterAlign)
        T += Font.Height

        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, Font.Height), CenterAlign)
        T += Font.Height

        T += 5

        e.Graphics.DrawString("Innbetaling", LargeFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, LargeFont.Height), CenterAlign)
        T += LargeFont.Height

        T += 10

        ' Each ruler takes one unit, hence the T += 1 after it.
        e.Graphics.DrawLine(Pens.Black, L, T, W, T)
        T += 1

        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), Font, System.Drawing.Brushes.Black, 0, T)
        T += Font.Height

        e.Graphics.DrawString("Kunde:", Font, System.Drawing.Brushes.Black, 0, T)
        e.Graphics.DrawString(mDeposit.Customer.Name, Font, System.Drawing.Brushes.Black, 50, T)
        T += Font.Height

        e.Graphics.DrawString("Selger:", Font, System.Drawing.Brushes.Black, 0, T)
        e.Graphics.DrawString(mDeposit.Employee.Name, Font, System.Drawing.Brushes.Black, 50, T)
        T += Font.Height

        e.Graphics.DrawLine(Pens.Black, L, T, W, T)
        T += 1

        e.Graphics.DrawString("Beskrivelse:", Font, System.Drawing.Brushes.Black, 0, T)
        e.Graphics.DrawString(mDeposit.Description, Font, System.Drawing.Brushes.Black, 100, T)
        T += Font.Height

        e.Graphics.DrawString("Beløp:", Font, System.Drawing.Brushes.Black, 0, T)
        ' Amount is converted implicitly with default formatting here, unlike the "n" format used
        ' for Totalt and the payments.
        e.Graphics.DrawString(mDeposit.Amount, Font, System.Drawing.Brushes.Black, 100, T)
        T += Font.Height

        e.Graphics.DrawString("Faktura nr:", Font, System.Drawing.Brushes.Black, 0, T)
        e.Graphics.DrawString(mDeposit.InvoiceNo, Font, System.Drawing.Brushes.Black, 100, T)
        T += Font.Height

        e.Graphics.DrawString("KID:", Font, System.Drawing.Brushes.Black, 0, T)
        e.Graphics.DrawString(mDeposit.Kid, Font, System.Drawing.Brushes.Black, 100, T)
        T += Font.Height

        e.Graphics.DrawLine(Pens.Black, L, T, W, T)
        T += 1

        ' The label's box spans 100 to 200 and the amount's spans 150 to 280, both right-aligned,
        ' so the total ends at the column's right edge.
        e.Graphics.DrawString("Totalt", BFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(100, T, 100, Font.Height), RightAlign)
        e.Graphics.DrawString(mDeposit.Amount.ToString("n"), BFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(150, T, 130, Font.Height), RightAlign)
        T += Font.Height

		T += Font.Height

        mDeposit.Payments.ApplySort(TypeDescriptor.GetProperties(GetType(DepositPayment)).Find("DepositPaymentType", False), ListSortDirection.Descending)

        Dim Remaining As Decimal = -mDeposit.Amount

        For Each DepositPayment As DepositPayment In mDeposit.Payments
            ' Names are measured wrapped at 130 wide, so a long name can take several lines; T
            ' then moves by the measured height instead of one font height, which keeps the next
            ' payment below the wrapped text.
            Dim Size As System.Drawing.SizeF = e.Graphics.MeasureString(DepositPayment.Name, Font, 130)
            e.Graphics.DrawString(DepositPayment.Name, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(45, T, Size.Width, Size.Height))
            e.Graphics.DrawString(DepositPayment.Amount.ToString("n"), Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(100, T, 130, Font.Height), RightAlign)
            If Size.Height > Font.GetHeight(e.Graphics) Then
                T = CInt(T + Size.Height)
            Else
                T += Font.Height
            End If
            Remaining += DepositPayment.Amount
        Next
        If Remaining > 0 Then
            e.Graphics.DrawString("Tilbake", Font, System.Drawing.Brushes.Black, 45, T)
            e.Graphics.DrawString(Remaining.ToString("n"), Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(100, T, 130, Font.Height), RightAlign)
            T += Font.Height
        End If

        T += Font.Height

        ' The footer is split on CRLF, and each piece is centred on its own line; NoWrap keeps
        ' each piece to one line.
        Dim L2() As String = Split(Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mDeposit, mDeposit.DepositDate), vbCrLf)
        For Each S As String In L2
            e.Graphics.DrawString(S, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, Font.Height), CenterAlign)
            T += Font.Height
        Next

        If mDeposit.ReceiptText <> String.Empty Then
            T += 10
            ' Deposit text is split first on LF and then each piece on form feed; every resulting
            ' piece gets its own centred line in the smaller note font.
            Dim L3() As String = Split(mDeposit.ReceiptText, vbLf)
            For Each ReceiptTextLine As String In L3
                Dim L4() As String = Split(ReceiptTextLine, vbFormFeed)
                For Each ReceiptTextSubLine As String In L4
                    e.Graphics.DrawString(ReceiptTextSubLine, NoteFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(L, T, W, NoteFont.Height), CenterAlign)
                    T += NoteFont.Height
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole receipt as one string and sends it in a single PrintNormal call to the
    ''' receipt station, so nothing reaches the printer until the string is complete. W is the
    ''' printer's characters per receipt line and sets the length of the rulers.
    ''' </summary>
    Private Sub CashReciept_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
        Dim W As Integer = p.RecLineChars
        Dim Line As New System.Text.StringBuilder

        'Logo
        Line.Append(OposPrinter.PrintTopLogo)

        ' Only non-empty parts are used: both give "Tlf: a, Fax: b", fax alone gives "Fax: b", and
        ' neither skips the line. The shop name and address are not written as text in this
        ' layout.
        Dim Description As String = String.Empty

        If mSetup.Telephone <> String.Empty Then
            Description = "Tlf: " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If Description <> String.Empty Then
                Description &= ", Fax: " & mSetup.Telefax
            Else
                Description = "Fax: " & mSetup.Telefax
            End If
        End If
        If Description <> String.Empty Then Line.AppendLine(OposPrinter.AlignC & Description)
        Line.AppendLine()

        Line.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Innbetaling")
        Line.Append(OposPrinter.Reset)

        Line.AppendLine(StrDup(W, "-"))
        ' This layout prints the deposit's own DepositDate in the culture's general format, while
        ' the log and the narrow layout print the time of printing.
        Line.AppendLine(mDeposit.DepositDate.ToString("g"))
        Line.AppendLine("Kunde: " & mDeposit.Customer.Name)
        Line.AppendLine("Selger: " & mDeposit.Employee.Name)
        Line.AppendLine(StrDup(W, "-"))
        Line.AppendLine("Beskrivelse: " & mDeposit.Description)
        Line.AppendLine("Beløp: " & mDeposit.Amount.ToString("n"))
        Line.AppendLine("FakturaNr: " & mDeposit.InvoiceNo)
        Line.AppendLine("KID: " & mDeposit.Kid)
        Line.AppendLine(StrDup(W, "-"))
        Line.AppendLine("Totalt " & mDeposit.Amount.ToString("n"))
        Line.AppendLine()

        mDeposit.Payments.ApplySort(TypeDescriptor.GetProperties(GetType(DepositPayment)).Find("DepositPaymentType", False), ListSortDirection.Descending)

        Dim Remaining As Decimal = -mDeposit.Amount
        For Each DepositPayment As DepositPayment In mDeposit.Payments
            Line.AppendLine(DepositPayment.Name & " " & DepositPayment.Amount.ToString("n"))
            Remaining += DepositPayment.Amount
        Next
        If Remaining > 0 Then
            Line.AppendLine()
            Line.AppendLine("Tilbake " & Remaining.ToString("n"))
        End If

        ' The footer is added only when it has visible text, with a blank line before it.
        If Not String.IsNullOrWhiteSpace(mSetupPrinting.ReceiptText) Then
            Line.AppendLine()
            Line.AppendLine(OposPrinter.CenterSection(Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mDeposit, mDeposit.DepositDate)))
        End If

        If mDeposit.ReceiptText <> String.Empty Then
            Line.AppendLine()
            Line.AppendLine(OposPrinter.CenterSection(mDeposit.ReceiptText))
        End If

        Line.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, Line.ToString)
    End Sub

    ''' <summary>
    ''' Joins the two parts with ", " only when both have non-blank text; otherwise it returns the
    ''' trimmed concatenation, so one blank part yields the other alone and two blank parts give "".
    ''' Example: with an empty address, zip and city, value2 is " ", which trims away, so the caller
    ''' drops the line.
    ''' </summary>
    Private Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            Return value1 & ", " & value2
        Else
            Return Trim(value1) & Trim(value2)
        End If
    End Function

    ''' <summary>
    ''' Lays out a full page in fixed regions: the shop header, a customer block, a column of
    ''' payment details on the right, and a table band from 180. Top is reset to absolute positions
    ''' between regions rather than carried on, so moving a block means adjusting those constants.
    ''' </summary>
    Private Sub CashRecieptA4_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim Font As New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
        Dim BFont As New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold)

        Dim CenterAlign As New System.Drawing.StringFormat
        CenterAlign.Alignment = System.Drawing.StringAlignment.Center
        CenterAlign.FormatFlags = System.Drawing.StringFormatFlags.NoWrap

        Dim RightAlign As New System.Drawing.StringFormat
        RightAlign.Alignment = System.Drawing.StringAlignment.Far
        RightAlign.FormatFlags = 0

        Dim LargeFont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
        Dim NoteFont As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)

        Dim Top As Integer = 0
        Dim Height As Integer = 80

        Dim PageWidth As Single = e.PageSettings.PrintableArea.Width
        Dim PageHeight As Single = e.PageSettings.PrintableArea.Height

        mPageCount += 1

        ' Header lines are collected first so they can be drawn down from the top or up from the
        ' page bottom; Lines(0) is always the shop name and is drawn bold.
        Dim Lines As New List(Of String)
        Lines.Add(mSetup.Name)
        If mSetup.Name2 <> String.Empty Then Lines.Add(mSetup.Name2)

        Dim Line As String = DivideByComma(mSetup.MailingAddress, mSetup.MailingZip & " " & mSetup.MailingCity)
        If Line <> String.Empty Then Lines.Add(Line)

        Line = DivideByComma(mSetup.VisitingAddress, mSetup.VisitingZip & " " & mSetup.VisitingCity)
        If Line <> String.Empty Then Lines.Add(Line)

        Line = String.Empty
        If mSetup.Telephone <> String.Empty Then
            Line = "Tlf: " & mSetup.Telephone
        End If
        If mSetup.Telefax <> String.Empty Then
            If Line <> String.Empty Then
                Line &= ", "
            End If
            Line &= "Faks: " & mSetup.Telefax
        End If
        If Line <> String.Empty Then Lines.Add(Line)

        If mSetup.CompanyNo <> String.Empty Then Lines.Add("Org.Nr: " & mSetup.CompanyNo)

        If mImage IsNot Nothing Then
            ' Uses the same fit as the narrow layout; Height ends as the drawn logo height and is
            ' used for Top below.
            Dim ImageWidth = CInt(Height * mImage.Width / mImage.Height)
            If ImageWidth > 280 Then
                ImageWidth = 260
                Height = CInt(ImageWidth * mImage.Height / mImage.Width)
            End If

            e.Graphics.DrawImage(mImage, New System.Drawing.RectangleF(0, 30, ImageWidth, Height))

            For I = Lines.Count - 1 To 1 Step -1
                e.Graphics.DrawString(Lines.Item(I), Font, System.Drawing.Brushes.Black, 0, PageHeight - ((Lines.Count - I) * Font.Height))
            Next
            e.Graphics.DrawString(Lines.Item(0), BFont, System.Drawing.Brushes.Black, 0, PageHeight - (Lines.Count * Font.Height))
        Else
            ' Without a logo, the header runs down from 10 at one font height per line.
            e.Graphics.DrawString(Lines.Item(0), BFont, System.Drawing.Brushes.Black, 0, 10)
            For I = 1 To Lines.Count - 1
                e.Graphics.DrawString(Lines.Item(I), Font, System.Drawing.Brushes.Black, 0, 10 + Font.Height * I)
            Next
        End If

        ' The customer block starts at 100 unless the logo's own pixel height plus 30 exceeds 100;
        ' then it starts at the drawn logo height plus 40. Example: a 400 x 100 logo drawn 65 high
        ' gives Top = 105.
        Top = 100
        If mImage IsNot Nothing AndAlso mImage.Height + 30 > 100 Then
            Top = Height + 40
        End If

        e.Graphics.DrawString(mDeposit.Customer.Name, BFont, System.Drawing.Brushes.Black, 20, Top)
        Top += BFont.Height
        e.Graphics.DrawString(mDeposit.Customer.MailingAddress, Font, System.Drawing.Brushes.Black, 20, Top)
        Top += Font.Height
        e.Graphics.DrawString(mDeposit.Customer.MailingZip & " " & mDeposit.Customer.MailingCity, Font, System.Drawing.Brushes.Black, 20, Top)
        Top += Font.Height

        ' Top jumps back to 60 for the right-hand column, 200 units in from the printable width,
        ' so it sits beside the customer block rather than below it.
        Top = 60
        e.Graphics.DrawString("Betaling " & mDeposit.ID, BFont, System.Drawing.Brushes.Black, PageWidth - 200, Top)
        Top += BFont.Height

        e.Graphics.DrawString("Dato:", Font, System.Drawing.Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(mDeposit.DepositDate.ToShortDateString, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 130, Top, 100, Font.Height))
        Top += Font.Height

        e.Graphics.DrawString("Klokke:", Font, System.Drawing.Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(mDeposit.DepositDate.ToShortTimeString, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 130, Top, 100, Font.Height))
        Top += Font.Height

        e.Graphics.DrawString("Vår ref:", Font, System.Drawing.Brushes.Black, PageWidth - 200, Top)
        e.Graphics.DrawString(mDeposit.Employee.Name, Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 130, Top, 100, Font.Height))
        Top += Font.Height

        e.Graphics.DrawString("Innbetaling", LargeFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(0, Top, PageWidth, LargeFont.Height), CenterAlign)
        Top += LargeFont.Height

        ' The band starts at a fixed 180: a ruler, a yellow strip one font height tall, another
        ' ruler, then 5 units of space before the details.
        Top = 180
        e.Graphics.DrawLine(Pens.Black, 0, Top, PageWidth, Top)
        Top += 1
        e.Graphics.FillRectangle(Brushes.Yellow, 0, Top, PageWidth, Font.Height)
        Top += Font.Height
        e.Graphics.DrawLine(Pens.Black, 0, Top, PageWidth, Top)
        Top += 5

        e.Graphics.DrawString("Beskrivelse:", Font, System.Drawing.Brushes.Black, 50, Top)
        e.Graphics.DrawString(mDeposit.Description, Font, System.Drawing.Brushes.Black, 150, Top)
        Top += Font.Height

        e.Graphics.DrawString("Beløp", Font, System.Drawing.Brushes.Black, 50, Top)
        e.Graphics.DrawString(mDeposit.Amount, Font, System.Drawing.Brushes.Black, 150, Top)
        Top += Font.Height

        e.Graphics.DrawString("Fakturanr:", Font, System.Drawing.Brushes.Black, 50, Top)
        e.Graphics.DrawString(mDeposit.InvoiceNo, Font, System.Drawing.Brushes.Black, 150, Top)
        Top += Font.Height

        e.Graphics.DrawString("KID", Font, System.Drawing.Brushes.Black, 50, Top)
        e.Graphics.DrawString(mDeposit.Kid, Font, System.Drawing.Brushes.Black, 150, Top)
        Top += Font.Height

        Top += Font.Height

        e.Graphics.DrawString("Totalt", BFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 200, Top, 100, Font.Height), RightAlign)
        e.Graphics.DrawString(mDeposit.Amount.ToString("n"), BFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 100, Top, 100, Font.Height), RightAlign)
        Top += Font.Height * 2

        Top += Font.Height * 2

        ' Payments are listed in the order the list currently holds, since this handler applies no
        ' sort; change is worked out as in the other layouts and shown only when positive.
        Dim Remaining As Decimal = -mDeposit.Amount

        For Each DepositPayment As DepositPayment In mDeposit.Payments
            e.Graphics.DrawString(DepositPayment.Name, Font, System.Drawing.Brushes.Black, PageWidth - 250, Top)
            e.Graphics.DrawString(DepositPayment.Amount.ToString("n"), Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 100, Top, 100, Font.Height), RightAlign)
            Top += Font.Height
            Remaining += DepositPayment.Amount
        Next
        If Remaining > 0 Then
            e.Graphics.DrawString("Tilbake", Font, System.Drawing.Brushes.Black, PageWidth - 250, Top)
            e.Graphics.DrawString(Remaining.ToString("n"), Font, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(PageWidth - 100, Top, 100, Font.Height), RightAlign)
            Top += Font.Height
        End If

        Top += Font.Height
    End Sub

End Class
