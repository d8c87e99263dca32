' Prints a receipt for one deposit and then writes a log entry for it. Print picks the output. It
' uses the OPOS receipt printer when no printer name is given, or the name equals
' Setup.SharedCashPrinter, and OposPrinter.IsActive. Otherwise it uses a PrintDocument whose
' PrintPage handler is the narrow receipt layout or the A4 layout, chosen by printable width. The
' handlers read the state Print prepares (mSetup, mSetupPrinting, mImage) plus the Deposit
' property, so Deposit must be assigned before Print is called. Both routes finish by logging the
' plain-text receipt built by GetLogReceipt.
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Text

Public Class PrintDeposit
    ''' <summary>
    ''' Only values above 1 are copied to the printer settings, so 0 or 1 leaves the driver's
    ''' default copy count.
    ''' </summary>
    Private mCopies As Integer
    Private mDeposit As Deposit
    Private mSetup As Setup
    Private mSetupPrinting As SetupPrinting
    ''' <summary>
    ''' Set from mSetup.Logo on each Print; only the A4 handler reads it, and the narrow handler
    ''' fetches mSetup.Logo itself.
    ''' </summary>
    Private mImage As Image
    Private mCurrentLine As Integer
    ''' <summary>
    ''' Reset to 0 before each PrintDocument run and raised by one on every PrintPage call.
    ''' </summary>
    Private mPageCount As Integer
    Private mPrintDocument As PrintDocument

    Public Property Copies() As Integer
        Set(ByVal Value As Integer)
            mCopies = Value
        End Set
        Get
            Return mCopies
        End Get
    End Property
    Public Property Deposit() As Deposit
        Set(ByVal Value As Deposit)
            mDeposit = Value
        End Set
        Get
            Return mDeposit
        End Get
    End Property

    ''' <summary>
    ''' Printer may be empty or whitespace to ask for the OPOS printer; any other name goes to the
    ''' Windows printer of that name.
    ''' </summary>
    Public Sub Print(ByVal Printer As String)
        ' Created on first use and kept, so later Print calls on the same instance reuse the same
        ' setup objects.
        If mSetup Is Nothing Then mSetup = New Setup
        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

        mImage = mSetup.Logo
        ' OPOS is used only when both the printer-name test and OposPrinter.IsActive hold; an
        ' inactive OPOS printer falls through to PrintDocument.
        If String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer Then
            If OposPrinter.IsActive Then
                CashReciept_OPOS(OposPrinter.Printer)
                ' Skips the PrintDocument setup but still reaches the log entry below.
                GoTo CreateLog
            End If
        End If

        mPrintDocument = New PrintDocument
        mPrintDocument.DocumentName = "Betalingskvittering"
        ' An empty name leaves PrinterSettings on the system default printer.
        If Printer <> String.Empty Then mPrintDocument.PrinterSettings.PrinterName = Printer

        ' The check runs before any handler is attached, so an unknown printer name stops Print
        ' with a WarningException and no log entry is written.
        If Not mPrintDocument.PrinterSettings.IsValid Then
            Throw New System.ComponentModel.WarningException("Ugyldig skriver")
        End If
        If mCopies > 1 Then mPrintDocument.PrinterSettings.Copies = mCopies
        ' PrintableArea is measured in hundredths of an inch, so below 500 means narrower than 5
        ' inches, e.g. a receipt roll; anything wider gets the A4 layout.
        If mPrintDocument.DefaultPageSettings.PrintableArea.Width < 500 Then
            AddHandler mPrintDocument.PrintPage, AddressOf CashReciept_PrintPage
        Else
            AddHandler mPrintDocument.PrintPage, AddressOf CashRecieptA4_PrintPage
        End If

        mPageCount = 0
        ' Print raises PrintPage; neither handler sets HasMorePages, so each copy is exactly one
        ' page.
        mPrintDocument.Print()
CreateLog:
        ' Runs after either route and dereferences mDeposit, its Employee and its Customer, so
        ' these must be set. GetLogReceipt runs here, after printing, and sorts Payments once
        ' more.
        Log.WriteLog(LogTypeEnum.DepositReceipt, My.Computer.Name, My.User.Name, mDeposit.ID, mDeposit.Employee.ID, mDeposit.Employee.Name, mDeposit.Customer.ID, mDeposit.Customer.CustomerNo, GetLogReceipt(), mDeposit.Amount, SelviFenGroup.GetCurrentDtg(mDeposit.Employee).ID, True)
    End Sub

    ''' <summary>
    ''' Builds the receipt as plain text, one field per line, joined with vbNewLine. The date comes
    ''' from Now at logging time, not from DepositDate.
    ''' </summary>
    Private Function GetLogReceipt() As String
        Dim sl As New List(Of String)

        sl.Add(mSetup.Name)
        sl.Add(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity)
        sl.Add("Tlf: " & mSetup.Telephone & " Faks: " & mSetup.Telefax)
        sl.Add("Org.nr: " & mSetup.CompanyNo)
        sl.Add("Innbetaling")
        sl.Add(StrDup(40, "-"))
        sl.Add("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"))
        sl.Add("Kunde:" & mDeposit.Customer.Name)
        sl.Add("Selger: " & mDeposit.Employee.Name)
        sl.Add(StrDup(40, "-"))
        sl.Add("Beskrivelse: " & mDeposit.Description)
        sl.Add("Beløp: " & mDeposit.Amount)
        sl.Add("FakturaNr: " & mDeposit.InvoiceNo)
        sl.Add("KID: " & mDeposit.Kid)
        sl.Add(StrDup(40, "-"))
        sl.Add("Totalt " & mDeposit.Amount.ToString("n"))
        ' ApplySort reorders the Payments list in place by DepositPaymentType, descending, so the
        ' logged payment order matches the narrow and OPOS receipts.
        mDeposit.Payments.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(DepositPayment)).Find("DepositPaymentType", False), System.ComponentModel.ListSortDirection.Descending)

        ' Starts at minus the amount and adds every payment. For an amount of 450 paid with 500,
        ' rest ends at 50 and a Tilbake line is added; payments of exactly 450 give 0 and no line.
        Dim rest As Decimal = -mDeposit.Amount

        For Each dp As DepositPayment In mDeposit.Payments
            sl.Add(dp.Name & " " & dp.Amount.ToString("n"))
            rest += dp.Amount
        Next
        If rest > 0 Then
            sl.Add("Tilbake " & rest.ToString("n"))
        End If

        ' Fills the field and date codes of the shared receipt text using this deposit and its
        ' DepositDate.
        sl.Add(PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mDeposit, mDeposit.DepositDate))

        If mDeposit.ReceiptText <> String.Empty Then sl.Add(mDeposit.ReceiptText)

        ' Joining an array of at least 16 fixed entries means the result is never empty.
        Return Join(sl.ToArray, vbNewLine)
    End Function

    ''' <summary>
    ''' Lays out the narrow receipt in a fixed column 280 units wide from x = 0. ypos only grows,
    ''' and each drawn row adds its font height to it.
    ''' </summary>
    Private Sub CashReciept_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim cffont As Font = New Font("Arial", 10.0, FontStyle.Regular)
        Dim bffont As Font = New Font("Arial", 10.0, FontStyle.Bold)
        Dim iteminfos As New Dictionary(Of Decimal, Decimal)

        Dim logo As Image = mSetup.Logo

        'Alignment and layout
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.NoWrap

        Dim sf2 As New StringFormat
        sf2.Alignment = StringAlignment.Far
        sf2.FormatFlags = 0

        Dim cfbfont As Font = New Font("Arial", 12.0, FontStyle.Bold)
        Dim receiptFont As Font = New Font("Arial", 8.0, FontStyle.Regular)

        Dim ypos As Integer = 0 ' Start
        Dim leftMarg As Integer = 0 ' Start
        Dim rightMarg As Integer = 280
        Dim logoHeight As Integer = 80

        ' Every layout step below is positioned from ypos, which starts at 0 on every page.
        mPageCount += 1
        'Logoen
        If Not logo Is Nothing Then
            ' Scales the logo to a height of 80. Example: a 400x100 logo gives width 80*400/100 =
            ' 320. That exceeds 280, so width becomes 260 and height 260*100/400 = 65.
            Dim width As Integer = logoHeight * logo.Width / logo.Height
            If width > 280 Then
                width = 260
                logoHeight = (width * logo.Height) / logo.Width
            End If
            ' Centres the logo in the column: with width 260, x = 280/2 - 260/2 + 0 = 10.
            Dim x As Integer = (rightMarg - leftMarg) / 2 - width / 2 + leftMarg
            e.Graphics.DrawImage(logo, New RectangleF(x, ypos, width, logoHeight))
            ypos += logoHeight
        End If

        ' sf centres each header line with NoWrap, so a line longer than 280 units is clipped, not
        ' wrapped.
        e.Graphics.DrawString(mSetup.Name, cffont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cffont.Height), sf)
        ypos += cffont.Height
        If mSetup.Name2 <> String.Empty Then
            e.Graphics.DrawString(mSetup.Name2, cffont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cffont.Height), sf)
            ypos += cffont.Height
        End If
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, cffont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cffont.Height), sf)
        ypos += cffont.Height
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Faks: " & mSetup.Telefax, cffont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cffont.Height), sf)
        ypos += cffont.Height
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, cffont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cffont.Height), sf)
        ypos += cffont.Height

        ypos += 5

        e.Graphics.DrawString("Innbetaling", cfbfont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cfbfont.Height), sf)
        ypos = ypos + cfbfont.Height


        ypos += 10

        e.Graphics.DrawLine(Pens.Black, leftMarg, ypos, rightMarg, ypos)
        ypos += 1

        ' Uses the current time rather than DepositDate, matching the log text.
        e.Graphics.DrawString("Dato: " & Now.ToString("dd.MM.yy kl. HH.mm"), cffont, Brushes.Black, 0, ypos)
        ypos += cffont.Height
        e.Graphics.DrawString("Kunde:", cffont, Brushes.Black, 0, ypos)
        e.Graphics.DrawString(mDeposit.Customer.Name, cffont, Brushes.Black, 50, ypos)
        ypos += cffont.Height
        e.Graphics.DrawString("Selger:", cffont, Brushes.Black, 0, ypos)
        e.Graphics.DrawString(mDeposit.Employee.Name, cffont, Brushes.Black, 50, ypos)
        ypos += cffont.Height


        e.Graphics.DrawLine(Pens.Black, leftMarg, ypos, rightMarg, ypos)
        ypos += 1

        e.Graphics.DrawString("Beskrivelse:", cffont, Brushes.Black, 0, ypos)
        e.Graphics.DrawString(mDeposit.Description, cffont, Brushes.Black, 100, ypos)

        ypos += cffont.Height

        e.Graphics.DrawString("Beløp:", cffont, Brushes.Black, 0, ypos)
        ' Amount is drawn by implicit string conversion, without the "n" formatting used for the
        ' total.
        e.Graphics.DrawString(mDeposit.Amount, cffont, Brushes.Black, 100, ypos)

        ypos += cffont.Height

        e.Graphics.DrawString("Faktura nr:", cffont, Brushes.Black, 0, ypos)
        e.Graphics.DrawString(mDeposit.InvoiceNo, cffont, Brushes.Black, 100, ypos)

        ypos += cffont.Height
        e.Graphics.DrawString("KID:", cffont, Brushes.Black, 0, ypos)
        e.Graphics.DrawString(mDeposit.Kid, cffont, Brushes.Black, 100, ypos)

        ypos += cffont.Height

        e.Graphics.DrawLine(Pens.Black, leftMarg, ypos, rightMarg, ypos)
        ypos += 1

        ' Both rectangles use sf2 (right-aligned). The label ends at x = 200 and the amount ends
        ' at x = 280, the right edge of the column.
        e.Graphics.DrawString("Totalt", bffont, Brushes.Black, New RectangleF(100, ypos, 100, cffont.Height), sf2)
        e.Graphics.DrawString(mDeposit.Amount.ToString("n"), bffont, Brushes.Black, New RectangleF(150, ypos, 130, cffont.Height), sf2)
        ypos += cffont.Height

        ypos += cffont.Height
        ' Same in-place sort as in GetLogReceipt, so payment types appear in descending order.
        mDeposit.Payments.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(DepositPayment)).Find("DepositPaymentType", False), System.ComponentModel.ListSortDirection.Descending)

        Dim rest As Decimal = -mDeposit.Amount

        For Each dp As DepositPayment In mDeposit.Payments
            ' MeasureString wraps the name to 130 units, so a long name may take several lines at
            ' x = 45.
            Dim sz As SizeF = e.Graphics.MeasureString(dp.Name, cffont, 130)
            e.Graphics.DrawString(dp.Name, cffont, Brushes.Black, New RectangleF(45, ypos, sz.Width, sz.Height))
            e.Graphics.DrawString(dp.Amount.ToString("n"), cffont, Brushes.Black, New RectangleF(100, ypos, 130, cffont.Height), sf2)

            ' Advances by the wrapped height when the name needs more than one line, so the next
            ' payment does not overlap it.
            If sz.Height > cffont.GetHeight(e.Graphics) Then
                ypos += sz.Height
            Else : ypos += cffont.Height
            End If

            rest += dp.Amount
        Next
        ' Only an overpayment gives a change line; rest of zero or less prints nothing.
        If rest > 0 Then
            e.Graphics.DrawString("Tilbake", cffont, Brushes.Black, 45, ypos)
            e.Graphics.DrawString(rest.ToString("n"), cffont, Brushes.Black, New RectangleF(100, ypos, 130, cffont.Height), sf2)

            ypos += cffont.Height
        End If

        ypos += cffont.Height

        ' The shared receipt text may span several lines; each line is centred on its own row.
        For Each s As String In Split(PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, Me.mDeposit, mDeposit.DepositDate), vbNewLine)
            e.Graphics.DrawString(s, cffont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, cffont.Height), sf)
            ypos += cffont.Height
        Next

        If mDeposit.ReceiptText <> String.Empty Then
            ypos += 10
            ' Deposit text is split on vbLf and again on form feeds, and each piece gets its own
            ' centred row in the smaller 8-point font.
            For Each line As String In Split(mDeposit.ReceiptText, vbLf)
                For Each section As String In Split(line, vbFormFeed)
                    e.Graphics.DrawString(section, receiptFont, Brushes.Black, New RectangleF(leftMarg, ypos, rightMarg, receiptFont.Height), sf)
                    ypos += receiptFont.Height
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds the whole OPOS receipt as one string of text and OposPrinter codes, then sends it in
    ''' a single PrintNormal call to the receipt station.
    ''' </summary>
    Private Sub CashReciept_OPOS(ByVal p As Microsoft.PointOfService.PosPrinter)
        ' RecLineChars is the character count of one receipt line, so each dash rule spans the
        ' full paper width, e.g. 42 dashes for 42 characters.
        Dim wWidth As Integer = p.RecLineChars
        Dim prnText As New System.Text.StringBuilder

        prnText.Append(OposPrinter.PrintTopLogo)
        Dim contact As String = String.Empty
        ' The contact line is added only if telephone or fax is set; with neither, no line is
        ' written.
        If mSetup.Telephone <> String.Empty Then contact = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If contact <> String.Empty Then contact &= "Fax: " & mSetup.Telefax Else contact = "Fax: " & mSetup.Telefax
        End If
        If contact <> String.Empty Then prnText.AppendLine(OposPrinter.AlignC & contact)
        prnText.AppendLine()
        prnText.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Innbetaling")

        prnText.Append(OposPrinter.Reset)
        prnText.AppendLine(StrDup(wWidth, "-"))
        ' The "g" format prints DepositDate as short date plus short time, whereas the other
        ' layouts' receipts print Now.
        prnText.AppendLine(mDeposit.DepositDate.ToString("g"))
        prnText.AppendLine("Kunde: " & mDeposit.Customer.Name)
        prnText.AppendLine("Selger: " & mDeposit.Employee.Name)
        prnText.AppendLine(StrDup(wWidth, "-"))
        prnText.AppendLine("Beskrivelse: " & mDeposit.Description)
        prnText.AppendLine("Beløp: " & mDeposit.Amount.ToString("n"))
        prnText.AppendLine("FakturaNr: " & mDeposit.InvoiceNo)
        prnText.AppendLine("KID: " & mDeposit.Kid)
        prnText.AppendLine(StrDup(wWidth, "-"))
        prnText.AppendLine("Totalt " & mDeposit.Amount.ToString("n"))
        prnText.AppendLine()

        ' Sorted in place like the other receipts, so the payments print in descending
        ' DepositPaymentType order.
        mDeposit.Payments.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(DepositPayment)).Find("DepositPaymentType", False), System.ComponentModel.ListSortDirection.Descending)
        Dim rest As Decimal = -mDeposit.Amount
        For Each dp As DepositPayment In mDeposit.Payments
            prnText.AppendLine(dp.Name & " " & dp.Amount.ToString("n"))
            rest += dp.Amount
        Next
        If rest > 0 Then
            prnText.AppendLine()
            prnText.AppendLine("Tilbake " & rest.ToString("n"))

        End If

        ' Unlike the narrow layout, blank shared receipt text is left out here, together with its
        ' empty spacer line.
        If Not String.IsNullOrWhiteSpace(mSetupPrinting.ReceiptText) Then
            prnText.AppendLine()
            prnText.AppendLine(OposPrinter.CenterSection(PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, Me.mDeposit, mDeposit.DepositDate)))
        End If
        If mDeposit.ReceiptText <> String.Empty Then
            prnText.AppendLine()
            prnText.AppendLine(OposPrinter.CenterSection(mDeposit.ReceiptText))
        End If
        ' FeedCut is appended last, after all receipt text.
        prnText.Append(OposPrinter.FeedCut)

        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, prnText.ToString)

    End Sub

    ''' <summary>
    ''' Joins two parts with ", " only when both are non-blank after trimming. Otherwise it returns
    ''' the trimmed non-blank part, or "" when both are blank. Example: ("A", "B") gives "A, B" and
    ''' (" ", "B") gives "B".
    ''' </summary>
    Private Function DivideByComma(ByVal value1 As String, ByVal value2 As String) As String
        If Trim(value1) <> String.Empty AndAlso Trim(value2) <> String.Empty Then
            DivideByComma = value1 & ", " & value2
        Else
            DivideByComma = Trim(value1) & Trim(value2)
        End If
    End Function

    ''' <summary>
    ''' Lays out the A4 page from PrintableArea width pw and height ph. The company block goes at
    ''' the top, or at the bottom when there is a logo. The customer block sits on the left and the
    ''' deposit facts on the right, followed by a details band and the totals.
    ''' </summary>
    Private Sub CashRecieptA4_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim cffont As New Font("Arial", 10.0, FontStyle.Regular)
        Dim bffont As New Font("Arial", 10.0, FontStyle.Bold)
        'Alignment and layout
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.NoWrap

        Dim sf2 As New StringFormat
        sf2.Alignment = StringAlignment.Far
        sf2.FormatFlags = 0

        Dim cfbfont As New Font("Arial", 12.0, FontStyle.Bold)
        Dim receiptFont As New Font("Arial", 8.0, FontStyle.Regular)

        Dim marge As Integer = 0
        Dim logoHeight As Integer = 80
        Dim ypos As Integer

        Dim pw As Single = e.PageSettings.PrintableArea.Width
        Dim ph As Single = e.PageSettings.PrintableArea.Height
        mPageCount += 1

        Dim s As List(Of String)
        Dim address As String
        Dim rest As Decimal

        s = New List(Of String)
        s.Add(mSetup.Name)
        If mSetup.Name2 <> String.Empty Then s.Add(mSetup.Name2)
        ' value2 is built as zip & " " & city, so it is " " when both are empty. That trims to
        ' blank, so no address line is added.
        address = DivideByComma(mSetup.MailingAddress, mSetup.MailingZip & " " & mSetup.MailingCity)
        If address <> String.Empty Then s.Add(address)
        address = DivideByComma(mSetup.VisitingAddress, mSetup.VisitingZip & " " & mSetup.VisitingCity)
        If address <> String.Empty Then s.Add(address)
        address = String.Empty
        If mSetup.Telephone <> String.Empty Then address = "Tlf: " & mSetup.Telephone
        If mSetup.Telefax <> String.Empty Then
            If address <> String.Empty Then address &= ", "
            address &= "Faks: " & mSetup.Telefax
        End If
        If address <> String.Empty Then s.Add(address)
        If mSetup.CompanyNo <> String.Empty Then s.Add("Org.Nr: " & mSetup.CompanyNo)

        ' With a logo, the logo is drawn at the top-left and the company lines move to the page
        ' bottom. s(0) is always present, because the name is added unconditionally.
        If mImage IsNot Nothing Then

            Dim width As Integer = logoHeight * mImage.Width / mImage.Height
            If width > 280 Then
                width = 260
                logoHeight = (width * mImage.Height) / mImage.Width
            End If
            e.Graphics.DrawImage(mImage, New RectangleF(0, 30, width, logoHeight))

            ' Counts upward from the bottom edge. With 4 lines, a 16-unit font and ph = 1100, s(3)
            ' lands at 1084, s(2) at 1068 and s(1) at 1052; the bold s(0) is then drawn at 1036.
            For k As Integer = s.Count - 1 To 1 Step -1
                e.Graphics.DrawString(s(k), cffont, Brushes.Black, 0, ph - ((s.Count - k) * cffont.Height))
            Next
            e.Graphics.DrawString(s(0), bffont, Brushes.Black, 0, ph - (s.Count * cffont.Height))
        Else
            ' Without a logo, the company lines run downward from y = 10, with the name in bold.
            e.Graphics.DrawString(s(0), bffont, Brushes.Black, 0, 10)
            For k As Integer = 1 To s.Count - 1
                e.Graphics.DrawString(s(k), cffont, Brushes.Black, 0, (10 + cffont.Height * k))
            Next

        End If

        ypos = 100
        If mImage IsNot Nothing Then
            ' Moves the customer block below a tall logo; otherwise it starts at y = 100.
            If mImage.Height + 30 > 100 Then ypos = logoHeight + 40
        End If
        e.Graphics.DrawString(mDeposit.Customer.Name, bffont, Brushes.Black, 20, ypos)
        ypos += bffont.Height
        e.Graphics.DrawString(mDeposit.Customer.MailingAddress, cffont, Brushes.Black, 20, ypos)
        ypos += cffont.Height
        e.Graphics.DrawString(mDeposit.Customer.MailingZip & " " & mDeposit.Customer.MailingCity, cffont, Brushes.Black, 20, ypos)
        ypos += cffont.Height
        ' The right-hand deposit block starts at y = 60 no matter how far the customer block went,
        ' because they sit in separate columns.
        ypos = 60
        e.Graphics.DrawString("Betaling " & mDeposit.ID, bffont, Brushes.Black, pw - 200, ypos)
        ypos += bffont.Height
        e.Graphics.DrawString("Dato:", cffont, Brushes.Black, pw - 200, ypos)
        e.Graphics.DrawString(mDeposit.DepositDate.ToShortDateString, cffont, Brushes.Black, New RectangleF(pw - 130, ypos, 100, cffont.Height))
        ypos += cffont.Height
        e.Graphics.DrawString("Klokke:", cffont, Brushes.Black, pw - 200, ypos)
        e.Graphics.DrawString(mDeposit.DepositDate.ToShortTimeString, cffont, Brushes.Black, New RectangleF(pw - 130, ypos, 100, cffont.Height))
        ypos += cffont.Height
        e.Graphics.DrawString("Vår ref:", cffont, Brushes.Black, pw - 200, ypos)
        e.Graphics.DrawString(mDeposit.Employee.Name, cffont, Brushes.Black, New RectangleF(pw - 130, ypos, 100, cffont.Height))
        ypos += cffont.Height

        e.Graphics.DrawString("Innbetaling", cfbfont, Brushes.Black, New RectangleF(0, ypos, pw, cfbfont.Height), sf)
        ypos = ypos + cfbfont.Height
        ' The details band always begins at y = 180 across the full printable width.
        ypos = 180

        e.Graphics.DrawLine(Pens.Black, 0, ypos, pw, ypos)
        ypos += 1
        ' The yellow strip is one regular-font line high and sits between two black rules.
        e.Graphics.FillRectangle(Brushes.Yellow, 0, ypos, pw, cffont.Height)
        ypos += cffont.Height
        e.Graphics.DrawLine(Pens.Black, 0, ypos, pw, ypos)
        ypos += 5

        e.Graphics.DrawString("Beskrivelse:", cffont, Brushes.Black, 50, ypos)
        e.Graphics.DrawString(mDeposit.Description, cffont, Brushes.Black, 150, ypos)

        ypos += cffont.Height

        e.Graphics.DrawString("Beløp", cffont, Brushes.Black, 50, ypos)
        e.Graphics.DrawString(mDeposit.Amount, cffont, Brushes.Black, 150, ypos)
        ypos += cffont.Height

        e.Graphics.DrawString("Fakturanr:", cffont, Brushes.Black, 50, ypos)
        e.Graphics.DrawString(mDeposit.InvoiceNo, cffont, Brushes.Black, 150, ypos)

        ypos += cffont.Height

        e.Graphics.DrawString("KID", cffont, Brushes.Black, 50, ypos)
        e.Graphics.DrawString(mDeposit.Kid, cffont, Brushes.Black, 150, ypos)
        ypos += cffont.Height

        ypos += cffont.Height

        ' The label and the amount are both right-aligned in the last 200 units of the printable
        ' width.
        e.Graphics.DrawString("Totalt", bffont, Brushes.Black, New RectangleF(pw - 200, ypos, 100, cffont.Height), sf2)
        e.Graphics.DrawString(mDeposit.Amount.ToString("n"), bffont, Brushes.Black, New RectangleF(pw - 100, ypos, 100, cffont.Height), sf2)
        ypos += cffont.Height * 2

        ypos += cffont.Height * 2

        ' Same overpayment rule as the narrow layout: change is printed only when payments exceed
        ' Amount.
        rest = -mDeposit.Amount

        ' Payments are listed in the list's current order; this handler applies no sort of its
        ' own.
        For Each dp As DepositPayment In mDeposit.Payments
            e.Graphics.DrawString(dp.Name, cffont, Brushes.Black, pw - 250, ypos)
            e.Graphics.DrawString(dp.Amount.ToString("n"), cffont, Brushes.Black, New RectangleF(pw - 100, ypos, 100, cffont.Height), sf2)
            ypos += cffont.Height
            rest += dp.Amount
        Next
        If rest > 0 Then
            e.Graphics.DrawString("Tilbake", cffont, Brushes.Black, pw - 250, ypos)
            e.Graphics.DrawString(rest.ToString("n"), cffont, Brushes.Black, New RectangleF(pw - 100, ypos, 100, cffont.Height), sf2)

            ypos += cffont.Height
        End If

        ypos += cffont.Height

    End Sub

End Class
