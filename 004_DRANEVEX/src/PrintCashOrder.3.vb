' Prints one slip per gift card to the OPOS receipt printer or to a Windows printer. The first
' PrintGiftcard collects card numbers from the current order, and the second takes a single
' number. The card being printed is passed through the shared field mGiftCardNo, so it must be set
' before each OPOS call or each mPrintDocument.Print(). Print() raises the PrintPage handler,
' which draws the slip for whatever number mGiftCardNo holds. Giftcard_PrintPage works out the
' balance from stored records: purchases, minus payments and deposits made with the card, minus
' returns.
Imports Microsoft.PointOfService
Imports System.Drawing.Printing
Imports PELLANOR

Partial Public Class PrintCashOrder

#Region " Private members & properties "

#End Region

#Region " Public methods "

  ''' <summary>
  ''' Prints a slip for every gift card sold on mOrder and, unless the summary is switched off, for
  ''' every card used to pay it.
  ''' </summary>
  Public Sub PrintGiftcard(ByVal Printer As String)

    If mSetup Is Nothing Then mSetup = New Setup
    If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

    ' The local logo takes precedence over the shared one.
    If mSetup.LocalLogo IsNot Nothing Then
      mImage = mSetup.LocalLogo
    Else
      mImage = mSetup.Logo
    End If

    Dim GiftCards As New List(Of String)
    Dim CentralizedGiftcards As New List(Of String)
    ' Lines for the gift card article add their serial numbers. Centralized gift card lines add
    ' the external references stored against the order line ID.
    For Each lOrderLine As OrderLine In mOrder.OrderLines
      If lOrderLine.Article.ID = mSetup.GiftCardArticleID Then
        For Each serial In lOrderLine.SerialNumbers
          GiftCards.Add(serial.SerialNumber)
        Next
      ElseIf lOrderLine.Article.ID = Setup.SharedCentralizedGiftCardId Then
        CentralizedGiftcards.AddRange(ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, lOrderLine.ID))
      End If
    Next

    ' Cards used as payment are listed only when the summary is enabled, so the payer gets a slip
    ' showing the remaining balance.
    If mSetupPrinting.DoNotPrintGiftCardSummary = False Then
      For Each cp In mOrder.CashPayments
        If cp.CashPaymentType = PaymentTypeEnum.GiftCard Then
          GiftCards.Add(cp.SerialNumber.SerialNumber)
        ElseIf cp.CashPaymentType = PaymentTypeEnum.ALTALIOGiftCard Then
          CentralizedGiftcards.Add(cp.StringRef)
        End If
      Next
    End If

    ' OPOS is used when no printer is named, or the named printer is the shared cash printer, and
    ' only while OPOS is active. Otherwise the named Windows printer is used.
    If (String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer) AndAlso OposPrinter.IsActive Then
      If GiftCards.Count > 0 Then
        For Each GiftCardNo In GiftCards
          mGiftCardNo = GiftCardNo
          Giftcard_OPOS(OposPrinter.Printer)
        Next
      End If
      If CentralizedGiftcards.Count > 0 Then
        For Each Gift In CentralizedGiftcards
          mGiftCardNo = Gift
          CentralizedGiftcard_OPOS(OposPrinter.Printer)
        Next
      End If
    Else
      If GiftCards.Count > 0 Then
        ' A fresh document per list keeps exactly one PrintPage handler on it.
        ' StandardPrintController prints without a progress dialog.
        mPrintDocument = Nothing
        mPrintDocument = New Printing.PrintDocument
        mPrintDocument.PrintController = New StandardPrintController
        mPrintDocument.DocumentName = "Gavekort"

        mPrintDocument.PrinterSettings.PrinterName = Printer
        ' An unknown printer name is cleared, and a PrinterName of Nothing makes PrinterSettings
        ' use the default printer.
        If Not mPrintDocument.PrinterSettings.IsValid Then mPrintDocument.PrinterSettings.PrinterName = Nothing

        AddHandler mPrintDocument.PrintPage, AddressOf Giftcard_PrintPage

        ' Print() runs synchronously, so the handler reads the mGiftCardNo assigned just before
        ' it. Each card becomes a separate print job.
        For Each GiftCardNo In GiftCards
          mGiftCardNo = GiftCardNo
          mPrintDocument.Print()
        Next
      End If
      If CentralizedGiftcards.Count > 0 Then
        mPrintDocument = Nothing
        mPrintDocument = New Printing.PrintDocument
        mPrintDocument.PrintController = New StandardPrintController
        mPrintDocument.DocumentName = "Gavekort"

        mPrintDocument.PrinterSettings.PrinterName = Printer
        If Not mPrintDocument.PrinterSettings.IsValid Then mPrintDocument.PrinterSettings.PrinterName = Nothing

        AddHandler mPrintDocument.PrintPage, AddressOf CentralizedGiftcard_PrintPage

        For Each Giftcard In CentralizedGiftcards
          mGiftCardNo = Giftcard
          mPrintDocument.Print()
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Prints one slip for a known card number; Centralized picks the centralized or the ordinary
  ''' layout.
  ''' </summary>
  Public Sub PrintGiftcard(ByVal giftcardNo As String, ByVal printer As String, ByVal Centralized As Boolean, Optional ByVal withDetails As Boolean = False)

    If mSetup Is Nothing Then mSetup = New Setup
    If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
    ' withDetails clears the suppression flag on mSetupPrinting itself, so later calls on this
    ' instance also print the summary.
    If withDetails AndAlso mSetupPrinting.DoNotPrintGiftCardSummary Then mSetupPrinting.DoNotPrintGiftCardSummary = False

    If mSetup.LocalLogo IsNot Nothing Then
      mImage = mSetup.LocalLogo
    Else
      mImage = mSetup.Logo
    End If

    mGiftCardNo = giftcardNo
    If (String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer) AndAlso OposPrinter.IsActive Then
      If Centralized Then
        CentralizedGiftcard_OPOS(OposPrinter.Printer)
      Else
        Giftcard_OPOS(OposPrinter.Printer)
      End If
    Else
      mPrintDocument = New Printing.PrintDocument
      mPrintDocument.PrintController = New StandardPrintController
      mPrintDocument.DocumentName = "Gavekort"

      ' Unlike the first overload, an empty printer name falls back to mSetup.CashPrinter when one
      ' is configured.
      If String.IsNullOrWhiteSpace(printer) Then
        If Not String.IsNullOrWhiteSpace(mSetup.CashPrinter) Then mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
      Else
        mPrintDocument.PrinterSettings.PrinterName = printer
      End If
      If Not mPrintDocument.PrinterSettings.IsValid Then mPrintDocument.PrinterSettings.PrinterName = Nothing

      If Centralized Then
        AddHandler mPrintDocument.PrintPage, AddressOf CentralizedGiftcard_PrintPage
      Else
        AddHandler mPrintDocument.PrintPage, AddressOf Giftcard_PrintPage
      End If

      mPrintDocument.Print()
    End If

  End Sub

#End Region

#Region " Printdocument print events "

  ''' <summary>
  ''' Draws the slip from top to bottom, advancing Y by each line's font height: header, card
  ''' number, balance history, balance, barcode, custom text.
  ''' </summary>
  Private Sub Giftcard_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

    Dim TextFont As New Font("Arial", 10, FontStyle.Regular)
    Dim CenterFormat As New StringFormat
    CenterFormat.Alignment = StringAlignment.Center

    Dim RightFormat As New StringFormat
    RightFormat.Alignment = StringAlignment.Far
    RightFormat.FormatFlags = 0

    Dim BoldTextFont As New Font("Arial", 12, FontStyle.Bold)
    Dim SmallTextFont As New Font("Arial", 8, FontStyle.Regular)

    Dim Y As Integer = 0
    Dim X As Integer = 0
    ' Right edge taken from the printable width. Every centred line and the separators span from X
    ' to XEnd.
    Dim XEnd As Integer = CInt(e.Graphics.VisibleClipBounds.Width)
    Dim LogoHeight As Integer = 80


    If mImage IsNot Nothing Then
      ' The logo is scaled to 80 high, keeping its aspect ratio, and capped by width. A 400x100
      ' logo gives width 320, over 280, so width 260 and height 65. With XEnd 280 its left edge is
      ' 140 - 130 = 10.
      Dim LogoWidth As Integer = CInt(LogoHeight * mImage.Width / mImage.Height)
      If LogoWidth > 280 Then
        LogoWidth = 260
        LogoHeight = CInt(LogoWidth * mImage.Height / mImage.Width)
      End If
      Dim LogoLeft As Integer = CInt((XEnd - X) / 2 - LogoWidth / 2 + X)
      e.Graphics.DrawImage(mImage, New RectangleF(LogoLeft, Y, LogoWidth, LogoHeight))
      Y = Y + LogoHeight
    End If

    e.Graphics.DrawString(mSetup.Name, TextFont, Brushes.Black, New RectangleF(X, Y, XEnd, TextFont.Height), CenterFormat)
    Y = Y + TextFont.Height
    If mSetup.Name2 <> String.Empty Then
      e.Graphics.DrawString(mSetup.Name2, TextFont, Brushes.Black, New RectangleF(X, Y, XEnd, TextFont.Height), CenterFormat)
      Y = Y + TextFont.Height
    End If
    e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, TextFont, Brushes.Black, New RectangleF(X, Y, XEnd, TextFont.Height), CenterFormat)
    Y = Y + TextFont.Height
    ' Phone and fax share one line, and each part appears only when set. The line is skipped when
    ' both are empty.
    Dim phoneLine As String = String.Empty
    If mSetup.Telephone <> String.Empty Then
      phoneLine = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone
    End If
    If mSetup.Telefax <> String.Empty Then
      If phoneLine <> String.Empty Then
        phoneLine = phoneLine & " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      Else
        phoneLine = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      End If
    End If
    If phoneLine <> String.Empty Then
      e.Graphics.DrawString(phoneLine, TextFont, Brushes.Black, New RectangleF(X, Y, XEnd, TextFont.Height), CenterFormat)
      Y = Y + TextFont.Height
    End If
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", mCulture) & ": " & mSetup.CompanyNo, TextFont, Brushes.Black, New RectangleF(X, Y, XEnd, TextFont.Height), CenterFormat)
    Y = Y + TextFont.Height

    Y = Y + 5
    e.Graphics.DrawString(Setup.GiftCardName, BoldTextFont, Brushes.Black, New RectangleF(X, Y, XEnd, BoldTextFont.Height), CenterFormat)
    Y = Y + BoldTextFont.Height
    e.Graphics.DrawString(mGiftCardNo, BoldTextFont, Brushes.Black, New RectangleF(X, Y, XEnd, BoldTextFont.Height), CenterFormat)
    Y = Y + BoldTextFont.Height
    Y = Y + 5
    e.Graphics.DrawLine(Pens.Black, X, Y, XEnd, Y)
    Y = Y + 3

    ' The balance starts as the sum of unit prices (Amount / Count) of the sales-order lines that
    ' sold this serial under the shared gift card article. Example: sold for 500, with 120 paid in
    ' the shop, 80 used on a deposit and no returns, gives 300.
    Dim TotalAmount = 0D
    Dim purchaceOrderlines As New SmartList(Of OrderLine)
    Dim transaksjonIds As New List(Of String)
    ' Single quotes are doubled so the card number stays a single SQL string literal.
    For Each serial In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and SerialNumber='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
      transaksjonIds.Add(serial.ID)
      If serial.OutType = SerialNumberOutType.SalesOrder Then
        Dim ordLine = New OrderLine(serial.OutId)
        purchaceOrderlines.Add(ordLine)
        ' A line with Count 0 adds nothing to the balance, but it is still listed as a purchase.
        If ordLine.Count <> 0 Then
          TotalAmount += ordLine.Amount / ordLine.Count
        End If
      End If
    Next

    Dim cashPayments As New SmartList(Of CashPayment)
    ' The payment query runs only when serial IDs exist, since the IN list would otherwise be
    ' empty. It matches payments of type code -3 whose RefID is one of those serial IDs.
    If transaksjonIds.Count > 0 Then
      cashPayments.Fill("CashPaymentType=-3 and RefID in (" & String.Join(",", transaksjonIds.ToArray) & ")")
    End If
    For Each cp In cashPayments
      TotalAmount -= cp.Amount
    Next

    ' Deposit payments are matched on the card number text instead of the serial IDs.
    Dim depositPayments As New SmartList(Of DepositPayment)("DepositPaymentType=-3 and StringRef='" & mGiftCardNo.Trim.Replace("'", "''") & "'")
    For Each dp In depositPayments
      TotalAmount -= dp.Amount
    Next

    Dim orderLinesReturn As New SmartList(Of OrderLine)
    ' Returned serials (InType 2) point to the return order line through InID, and each subtracts
    ' its unit amount.
    For Each serial In New SmartList(Of SerialNumber)("ArticleId=" & Setup.SharedGiftCardArticleId & " and InType=2 and SerialNumber='" & mGiftCardNo.Replace("'", "''") & "'")
      Dim ordLine As New OrderLine(serial.InID)
      orderLinesReturn.Add(ordLine)
      If ordLine.Count <> 0 Then
        TotalAmount -= ordLine.Amount / ordLine.Count
      End If
    Next


    ' The print date is the current time. The customer and salesperson come from the first
    ' purchase line only.
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture), TextFont, Brushes.Black, 0, Y)
    Y = Y + TextFont.Height
    If purchaceOrderlines.Count > 0 Then
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & purchaceOrderlines(0).Order.Customer.Name, TextFont, Brushes.Black, 0, Y)
      Y = Y + TextFont.Height
      e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & purchaceOrderlines(0).Order.Employee.Name, TextFont, Brushes.Black, 0, Y)
      Y = Y + TextFont.Height
    End If
    e.Graphics.DrawLine(Pens.Black, X, Y, XEnd, Y)
    Y = Y + 1

    ' The history lists purchases, usage and returns, each followed by a blank line. Amounts are
    ' right-aligned in a 130-wide column starting at 150.
    If mSetupPrinting.DoNotPrintGiftCardSummary = False Then
      If purchaceOrderlines.Count > 0 Then
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Purchase", mCulture), TextFont, Brushes.Black, 0, Y)
        Y = Y + TextFont.Height
        For Each ordline In purchaceOrderlines
          e.Graphics.DrawString(ordline.OrderLineDate.ToString("g", mCulture), TextFont, Brushes.Black, 20, Y)
          e.Graphics.DrawString((ordline.Amount / ordline.Count).ToString("n", mCulture), TextFont, Brushes.Black, New RectangleF(150, Y, 130, TextFont.GetHeight(e.Graphics)), RightFormat)
          Y = Y + TextFont.Height
        Next
        Y = Y + TextFont.Height
      End If
      If cashPayments.Count > 0 OrElse depositPayments.Count > 0 Then
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Usage", mCulture), TextFont, Brushes.Black, 0, Y)
        Y = Y + TextFont.Height
        For Each ordline In cashPayments
          ' Usage dates come from the paying order's invoice date, and from the deposit date for
          ' deposit payments.
          e.Graphics.DrawString(ordline.Order.InvoiceDate.Value.ToString("g", mCulture), TextFont, Brushes.Black, 20, Y)
          e.Graphics.DrawString(ordline.Amount.ToString("n", mCulture), TextFont, Brushes.Black, New RectangleF(150, Y, 130, TextFont.GetHeight(e.Graphics)), RightFormat)
          Y = Y + TextFont.Height
        Next
        For Each ordline In depositPayments
          e.Graphics.DrawString(ordline.Deposit.DepositDate.ToString("g", mCulture), TextFont, Brushes.Black, 20, Y)
          e.Graphics.DrawString(ordline.Amount.ToString("n", mCulture), TextFont, Brushes.Black, New RectangleF(150, Y, 130, TextFont.GetHeight(e.Graphics)), RightFormat)
          Y = Y + TextFont.Height
        Next
        Y = Y + TextFont.Height
      End If
      If orderLinesReturn.Count > 0 Then
        e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnString", mCulture), TextFont, Brushes.Black, 0, Y)
        Y = Y + TextFont.Height
        For Each ordline In orderLinesReturn
          e.Graphics.DrawString(ordline.OrderLineDate.ToString("g", mCulture), TextFont, Brushes.Black, 20, Y)
          e.Graphics.DrawString((ordline.Amount / ordline.Count).ToString("n", mCulture), TextFont, Brushes.Black, New RectangleF(150, Y, 130, TextFont.GetHeight(e.Graphics)), RightFormat)
          Y = Y + TextFont.Height
        Next
        Y = Y + TextFont.Height
      End If
    End If

    ' The balance is printed in bold and centred, and 10 extra units are left before the barcode.
    e.Graphics.DrawString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Balance", mCulture) & " " & TotalAmount.ToString("n", mCulture), BoldTextFont, Brushes.Black, New RectangleF(X, Y, XEnd, BoldTextFont.Height), CenterFormat)
    Y = CInt(Y + BoldTextFont.GetHeight(e.Graphics) + 10)

    Dim bmp As Bitmap
    ' On custom resolutions that are not a multiple of 100, the barcode is rendered at factor =
    ' rounded DpiX / 100 and tagged with the device DPI. Its position is then converted to page
    ' units by 100 / Dpi * value * factor. At 203 dpi, factor 2 and Y 300 give about 295.6.
    If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
      Dim factor = CInt(e.Graphics.DpiX / 100)
      ' A number that passes the GTIN-13 check prints as EAN-13, and any other number prints as
      ' Code 128, both 30 high.
      If Ean.IsGTIN13(mGiftCardNo) Then
        bmp = Ean.GetEan13(mGiftCardNo, 30, factor)
      Else
        bmp = Code128.GetCode128(Me.mGiftCardNo, 30, factor, False, False)
      End If
      bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
      e.Graphics.DrawImage(bmp, New PointF(100 / e.Graphics.DpiX * CInt((XEnd - bmp.Width) / 2) * factor, 100 / e.Graphics.DpiY * Y * factor))
    Else
      If Ean.IsGTIN13(mGiftCardNo) Then
        bmp = Ean.GetEan13(mGiftCardNo, 30, 1)
      Else
        bmp = Code128.GetCode128(Me.mGiftCardNo, 30, 1, False, False)
      End If
      ' At standard resolutions the bitmap is drawn at factor 1, centred horizontally at Y.
      e.Graphics.DrawImage(bmp, CInt((XEnd - bmp.Width) / 2), Y)
    End If

    ' The custom text has date codes filled from the latest purchase invoice date, with a missing
    ' date taken as now, or from now when there are no purchases. It wraps to XEnd - 20 with 10
    ' margins.
    If mSetupPrinting.GiftCardText <> String.Empty Then
      Y = Y + 25
      Dim text As String
      If purchaceOrderlines.Count > 0 Then
        text = Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, purchaceOrderlines.Max(Function(item) item.Order.InvoiceDate.GetValueOrDefault(Now)))
      Else
        text = Tools.ReplaceDateCodes(mSetupPrinting.GiftCardText, Now)
      End If
      Dim textSize = e.Graphics.MeasureString(text, TextFont, XEnd - 20)
      e.Graphics.DrawString(text, TextFont, Brushes.Black, New RectangleF(10, Y, XEnd - 20, textSize.Height), CenterFormat)
    End If

  End Sub

#End Region

End Class
