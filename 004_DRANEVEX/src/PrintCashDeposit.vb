''' <summary>
''' Prints a bank-deposit receipt for the assigned CashDeposit, either on an OPOS receipt printer or
''' through a Windows PrintDocument. The caller sets CashDeposit and then calls PrintBong. PrintBong
''' loads a fresh Setup into mSetup before choosing a path, because both renderers read shop details
''' from it. When OposPrinter.IsActive, Bong_OPOS builds the whole receipt as one string with
''' OposPrinter formatting codes and sends it in a single call. Otherwise a PrintDocument is aimed
''' at the configured cash printer, and its PrintPage handler draws similar content with GDI+ in a
''' 280 px wide layout.
''' </summary>
Public Class PrintCashDeposit

  Private mCashDeposit As CashDeposit
  Private mSetup As Setup
  Private mPrintDocument As System.Drawing.Printing.PrintDocument

  Public Property CashDeposit() As CashDeposit
    Get
      Return mCashDeposit
    End Get
    Set(value As CashDeposit)
      mCashDeposit = value
    End Set
  End Property

  Public Sub PrintBong()
    mSetup = New Setup
    If OposPrinter.IsActive Then
      Bong_OPOS(OposPrinter.Printer())
      Return
    End If

    mPrintDocument = New Drawing.Printing.PrintDocument
    AddHandler mPrintDocument.PrintPage, AddressOf Bong_PrintPage
    ' An empty CashPrinter leaves the document on the system default printer.
    If mSetup.CashPrinter <> String.Empty Then
      mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
    End If
    ' An unknown printer name is reported as a WarningException before anything is sent.
    If Not mPrintDocument.PrinterSettings.IsValid Then
      Throw New Global.System.ComponentModel.WarningException("Ugyldig skriver")
    End If
    ' Print raises PrintPage, and the handler never sets HasMorePages, so the receipt is a single
    ' page.
    mPrintDocument.Print()
  End Sub

  Private Sub Bong_PrintPage(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
    Dim imgLogo As Image = mSetup.Logo()
    Dim sfBong As New StringFormat With {.Alignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
    Dim sfRight As New StringFormat With {.Alignment = StringAlignment.Far, .FormatFlags = 0} ' kan bryte ord over linjer
    Dim fontNormal As New Font("Arial", 10)
    Dim dy As Integer = 0
    Dim x As Integer = 0
    Dim width As Integer = 280 ' Max width av utskrift for en 80mm bong
    Dim height As Integer = 80

    If imgLogo IsNot Nothing Then  ' Logo
      ' The logo is scaled to 80 px high with its aspect ratio kept. For example, a 400x100 logo
      ' gives 320 px, which is over 280, so the width becomes 260 and the height is recomputed as
      ' 260*100/400 = 65.
      Dim wImg As Integer = height * imgLogo.Width / imgLogo.Height
      If wImg > 280 Then
        wImg = 260
        height = wImg * imgLogo.Height / imgLogo.Width
      End If
      ' This centres the logo in the print width: with x = 0 and width 280, a 260 px logo starts
      ' at 140 - 130 = 10.
      Dim xImg As Integer = (width - x) / 2 - wImg / 2 + x
      e.Graphics.DrawImage(imgLogo, New RectangleF(xImg, dy, wImg, height))
      dy += height
    End If
    e.Graphics.DrawString(mSetup.Name, fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfBong)
    dy += fontNormal.Height
    If mSetup.Name2 <> String.Empty Then
      e.Graphics.DrawString(mSetup.Name2, fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfBong)
      dy += fontNormal.Height
    End If
    e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfBong)
    dy += fontNormal.Height
    e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfBong)
    dy += fontNormal.Height
    e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfBong)
    dy += fontNormal.Height

    e.Graphics.DrawLine(Pens.Black, x, dy, width, dy)
    ' Text starts just below the separator line.
    dy += 1
    e.Graphics.DrawString("Skrevet ut: " & Now.ToString("dd.MM.yy kl. HH.mm"), fontNormal, Brushes.Black, 0, dy)
    dy += fontNormal.Height
    ' The register id is the licence number joined to the group id, followed by the group name in
    ' brackets.
    e.Graphics.DrawString("KasseId: " & mSetup.LicenceNo & "-" & mCashDeposit.SelviFenGroup.Id & " (" & mCashDeposit.SelviFenGroup.Name & ")", fontNormal, Brushes.Black, 0, dy)
    dy += fontNormal.Height + 10
    e.Graphics.DrawString("Satt i bank " & mCashDeposit.CashDepositDate.ToString("dd.MM.yy HH.mm"), New Font("Arial", 15), Brushes.Black, New RectangleF(x, dy, width, (New Font("Arial", 15)).Height), sfBong)
    dy += (New Font("Arial", 15)).Height + 10
    e.Graphics.DrawLine(Pens.Black, x, dy, width, dy)
    dy += 5

    e.Graphics.DrawString("Beløp", fontNormal, Brushes.Black, 0, dy)
    ' The value is right-aligned in a full-width rectangle on the same row as the left-drawn
    ' label. The "n" format adds group separators and decimals according to the current culture.
    e.Graphics.DrawString(mCashDeposit.Amount.ToString("n"), fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfRight)
    dy += fontNormal.Height
    e.Graphics.DrawString("Referanse", fontNormal, Brushes.Black, 0, dy)
    e.Graphics.DrawString(mCashDeposit.BankReference, fontNormal, Brushes.Black, New RectangleF(x, dy, width, fontNormal.Height), sfRight)
    dy += fontNormal.Height

    e.Graphics.DrawLine(Pens.Black, x, dy, width, dy)
    ' The 40 px gap between the two lines leaves room for a signature, and the employee name is
    ' printed under the lower line.
    dy += 40
    e.Graphics.DrawLine(Pens.Black, x, dy, width, dy)
    dy += 2
    e.Graphics.DrawString(mCashDeposit.Employee.Name, fontNormal, Brushes.Black, 0, dy)
    dy += fontNormal.Height

  End Sub

  Private Sub Bong_OPOS(p As Microsoft.PointOfService.PosPrinter)
    ' RecLineChars is the receipt width in characters, so the dashed signature line spans the full
    ' paper width.
    Dim trunc As Integer = p.RecLineChars
    Dim sb As New System.Text.StringBuilder
    Dim s As String
    sb.Append(OposPrinter.PrintTopLogo)
    s = String.Empty
    ' Phone and fax are combined so that an empty value is omitted, and the whole line is skipped
    ' when both are empty.
    If mSetup.Telephone <> String.Empty Then
      s = "Tlf: " & mSetup.Telephone
    End If
    If mSetup.Telefax <> String.Empty Then
      If s <> String.Empty Then
        s &= " Fax: " & mSetup.Telefax
      Else
        s = "Fax: " & mSetup.Telefax
      End If
    End If
    If s <> String.Empty Then
      sb.AppendLine(OposPrinter.AlignC & s)
    End If
    sb.AppendLine()
    sb.AppendLine()
    sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Bankinnskudd")
    sb.AppendLine()
    sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeNormal & Now.ToString("g"))
    sb.AppendLine(OposPrinter.AlignC & mSetup.LicenceNo & "-" & mCashDeposit.SelviFenGroup.Id & " (" & mCashDeposit.SelviFenGroup.Name & ")")
    sb.AppendLine()
    sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & "Satt i bank " & mCashDeposit.CashDepositDate.ToString("dd.MM.yy HH.mm"))
    sb.AppendLine(OposPrinter.Reset)
    sb.AppendLine(OposPrinter.MakeLine("Beløp", Nothing, mCashDeposit.Amount.ToString("n")))
    sb.AppendLine(OposPrinter.MakeLine("Referanse", Nothing, mCashDeposit.BankReference))
    sb.AppendLine()
    sb.AppendLine()
    sb.AppendLine(StrDup(trunc, "-"))
    sb.AppendLine(mCashDeposit.Employee.Name)
    ' The receipt ends with FeedCut, and the complete text goes to the receipt station in one
    ' PrintNormal call.
    sb.Append(OposPrinter.FeedCut)
    p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
  End Sub

End Class
