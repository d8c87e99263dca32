' Prints return notes and gift cards for an order, either as raw text on an OPOS receipt printer
' or through a PrintDocument when OPOS is not in use. ReturnNote_OPOS builds the receipt for the
' order line at mCurrentLine and ends it with a Code128 barcode. Each PrintGiftcard overload picks
' a logo, sets mGiftCardNo before every print call, and routes to the OPOS routines when the
' target is blank or the shared cash printer and OPOS is active. Otherwise it attaches a PrintPage
' handler to a new PrintDocument. mCulture, mOrderLines, mCurrentLine, mSetup and mSetupPrinting
' must be set before ReturnNote_OPOS runs.
Imports System.Drawing.Printing
Imports PELLANOR
Imports System.Globalization
Imports Microsoft.PointOfService

Partial Public Class PrintCashOrder
'**************************************************************************************************
  Private Sub ReturnNote_OPOS(ByVal p As PosPrinter)

        ' With no culture set, LCID 1044 is used, and every localized label and the date format
        ' below follow it.
        If mCulture Is Nothing Then
            mCulture = CultureInfo.GetCultureInfo(1044)
        End If

        ' Receipt width in characters; each separator line is this many dashes, so it spans the
        ' full paper width.
        Dim Chars = p.RecLineChars
    Dim sb As New Text.StringBuilder
    sb.Append(OposPrinter.PrintTopLogo)

    ' Phone and fax share one centered line: either value alone, both joined by a space, or no
    ' line at all when both are empty.
    Dim phoneText As String = String.Empty
    If mSetup.Telephone <> String.Empty Then
      phoneText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", mCulture) & ": " & mSetup.Telephone


    End If

    If mSetup.Telefax <> String.Empty Then
      If phoneText <> String.Empty Then
        phoneText &= " " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      Else
        phoneText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", mCulture) & ": " & mSetup.Telefax
      End If
    End If

    If phoneText <> String.Empty Then
      sb.AppendLine(OposPrinter.AlignC & phoneText)
    End If

    ' The title is printed centered and tall; the Reset at the start of the next line clears those
    ' attributes before the separator.
    sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReturnNote", mCulture))


    sb.AppendLine(OposPrinter.Reset & StrDup(Chars, "-"))
        ' Append, not AppendLine, keeps the date ("g" gives short date plus short time) on the
        ' same line as the right-aligned order number.
        sb.Append(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("DateString", mCulture) & ": " & Now.ToString("g", mCulture))
    sb.AppendLine(OposPrinter.AlignR & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OrderNo", mCulture) & ": " & mOrderLines(mCurrentLine).Order.ID)

    sb.Append(OposPrinter.Reset)
    sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Customer", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Customer.Name)
    sb.AppendLine(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("OurRef", mCulture) & ": " & mOrderLines(mCurrentLine).Order.Employee.Name)
    sb.AppendLine(StrDup(Chars, "-"))

    sb.AppendLine(mOrderLines(mCurrentLine).ArticleNo)
    sb.AppendLine(mOrderLines(mCurrentLine).Description)

    ' The extra info line is printed only when it has visible text.
    If String.IsNullOrWhiteSpace(mOrderLines(mCurrentLine).Info) = False Then
      sb.AppendLine(mOrderLines(mCurrentLine).Info)
    End If

    ' The configured note text has its field and date codes replaced for the order, using the
    ' invoice date or the current time when that date is empty. It is framed by separators;
    ' without a text, only a blank line is added.
    If mSetupPrinting.ReturnNoteText <> String.Empty Then
      sb.AppendLine(StrDup(Chars, "-"))
      Dim TextField As String = Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReturnNoteText, mOrderLines(mCurrentLine).Order, mOrderLines(mCurrentLine).Order.InvoiceDate.GetValueOrDefault(Now))
      sb.AppendLine(OposPrinter.AlignC & TextField)
      sb.AppendLine(StrDup(Chars, "-"))
    Else
      sb.AppendLine()
    End If

    Dim barcode As String

    ' Builds the barcode. For WithArticleNoAndPrice it is "%R0", the code length as at least two
    ' digits, the code, then unit price times 167 rounded away from zero. E.g. code "12345678",
    ' Amount 300, Count 2: 150*167=25050, giving "%R0" & "08" & "12345678" & "25050".
    Select Case mSetupPrinting.ReturnNoteType

      Case ReturnNoteTypeEnum.WithArticleNoAndPrice

        ' Code source in priority order: the first EAN of the size/color variant (when its ID is
        ' positive and the EAN is non-empty), then the article's first EAN, then the article
        ' number.
        If mOrderLines(mCurrentLine).SizeColor.ID > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos.Count > 0 AndAlso mOrderLines(mCurrentLine).SizeColor.EanNos(0).lu <> String.Empty Then
          barcode = "%R0" & mOrderLines(mCurrentLine).SizeColor.EanNos(0).lu.Length.ToString("00") & mOrderLines(mCurrentLine).SizeColor.EanNos(0).lu & Math.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")

        ElseIf mOrderLines(mCurrentLine).Article.FirstEanNo <> String.Empty Then
          barcode = "%R0" & mOrderLines(mCurrentLine).Article.FirstEanNo.Length.ToString("00") & mOrderLines(mCurrentLine).Article.FirstEanNo & Math.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")

        Else
          barcode = "%R0" & mOrderLines(mCurrentLine).ArticleNo.Length.ToString("00") & mOrderLines(mCurrentLine).ArticleNo & Math.Round(mOrderLines(mCurrentLine).Amount / mOrderLines(mCurrentLine).Count * 167, 0, MidpointRounding.AwayFromZero).ToString("0")
        End If

      ' For every other note type the barcode is "%R" followed by the order line ID.
      Case Else
        barcode = "%R" & mOrderLines(mCurrentLine).ID

    End Select


    ' When the printer can print receipt barcodes, the text goes out first and the barcode follows
    ' as a separate call, sized twice the receipt line height in both dimensions.
    If p.CapRecBarCode Then
      p.PrintNormal(PrinterStation.Receipt, sb.ToString)

      Try
        p.PrintBarCode(PrinterStation.Receipt, barcode, BarCodeSymbology.Code128, p.RecLineHeight * 2, p.RecLineHeight * 2, PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
      Catch inner As Exception
        ' On failure, the barcode is retried rotated left 90 degrees if the printer lists that
        ' rotation. Otherwise, or if the retry also fails, it is printed as a plain text line.
        Try
          If System.Array.IndexOf(Of Rotation)(p.RecBarCodeRotationList, Rotation.Left90) >= 0 Then

            p.RotateSpecial = Rotation.Left90
            p.PrintBarCode(PrinterStation.Receipt, barcode, BarCodeSymbology.Code128, p.RecLineHeight * 2, p.RecLineHeight * 2, PosPrinter.PrinterBarCodeCenter, BarCodeTextPosition.Below)
          Else
            p.PrintNormal(PrinterStation.Receipt, vbCrLf & barcode & vbCrLf)
          End If
        Catch ex As Exception
          p.PrintNormal(PrinterStation.Receipt, vbCrLf & barcode & vbCrLf)
        Finally

          ' Rotation is restored in Finally so later output on the shared printer is not printed
          ' rotated.
          p.RotateSpecial = Rotation.Normal
        End Try
      End Try
      ' Feed and cut come only after the barcode, so the ticket is complete before cutting.
      p.PrintNormal(PrinterStation.Receipt, OposPrinter.FeedCut)
    Else
      ' Without barcode support, the barcode text and the feed/cut join the same text job, sent in
      ' a single call.
      sb.AppendLine(barcode)
      sb.Append(OposPrinter.FeedCut)
      p.PrintNormal(PrinterStation.Receipt, sb.ToString)

    End If

  End Sub
'**************************************************************************************************
  ''' <summary>
  ''' prints giftcards for the order
  ''' for the order or for unreported payments
  ''' </summary>
  Public Sub PrintGiftcard(ByVal Printer As String)

    ' Missing setup objects are replaced by fresh defaults so the lookups below do not fail.
    If mSetup Is Nothing Then mSetup = New Setup
    If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

    ' The local logo takes precedence over the shared one.
    If mSetup.LocalLogo IsNot Nothing Then
      mImage = mSetup.LocalLogo
    Else
      mImage = mSetup.Logo
    End If

    Dim ls As New List(Of String)
    Dim ls2 As New List(Of String)

    ' Lines for the configured gift card article add one entry per serial number. Lines for the
    ' centralized gift card article add every external reference stored for that line ID.
    For Each Line In mOrder.OrderLines
      If Line.Article.ID = mSetup.GiftCardArticleID Then
        For Each SerNo In Line.SerialNumbers
          ls.Add(SerNo.lv)
        Next
      ElseIf Line.Article.ID = Setup.SharedCentralizedGiftCardId Then
        ls2.AddRange(ExternalReferences.GetMultipleReference(ReferenceType.CentralizedGiftCardNo, Line.ID))
      End If
    Next

    ' Unless summaries are suppressed, gift card payments made on the order are added too.
    If mSetupPrinting.DoNotPrintGiftCardSummary = False Then
      'unreported gift vouchers
      For Each Payment In mOrder.CashPayments
        If Payment.CashPaymentType = CashPayment.enumCashPaymentType.GiftCard Then
          ls.Add(Payment.SerialNumber.lv)
        ElseIf Payment.CashPaymentType = CashPayment.enumCashPaymentType.CentralizedGiftCard Then
          ls2.Add(Payment.StringRef)
        End If
      Next
    End If


    ' A blank printer name or the shared cash printer routes to OPOS when it is active; each card
    ' is printed by its own call, and the method returns without touching PrintDocument.
    If String.IsNullOrWhiteSpace(Printer) OrElse Setup.SharedCashPrinter = Printer Then
      If OposPrinter.IsActive Then
        If ls.Count > 0 Then
          For Each GiftCardNo In ls
            mGiftCardNo = GiftCardNo
            Giftcard_OPOS(OposPrinter.Printer)
          Next
        End If

        If ls2.Count > 0 Then
          For Each StringRef In ls2
            mGiftCardNo = StringRef
            CentralizedGiftcard_OPOS(OposPrinter.Printer)
          Next
        End If


        Exit Sub
      End If
    End If

    ' Each list gets its own PrintDocument and handler, and each card triggers one Print with
    ' mGiftCardNo set just before it.
    If ls.Count > 0 Then
      mPrintDocument = Nothing
      mPrintDocument = New PrintDocument

      mPrintDocument.PrintController = New StandardPrintController
      mPrintDocument.DocumentName = "Gavekort"

      mPrintDocument.PrinterSettings.PrinterName = Printer
      ' An invalid printer name is cleared so PrinterSettings falls back to the default printer.
      If mPrintDocument.PrinterSettings.IsValid = False Then mPrintDocument.PrinterSettings.PrinterName = Nothing

      AddHandler mPrintDocument.PrintPage, AddressOf Giftcard_PrintPage
      For Each GiftCardNo In ls
        mGiftCardNo = GiftCardNo
        mPrintDocument.Print()
      Next
    End If

    If ls2.Count > 0 Then
      mPrintDocument = Nothing
      mPrintDocument = New PrintDocument

      mPrintDocument.PrintController = New StandardPrintController
      mPrintDocument.DocumentName = "Gavekort"

      mPrintDocument.PrinterSettings.PrinterName = Printer
      If mPrintDocument.PrinterSettings.IsValid = False Then mPrintDocument.PrinterSettings.PrinterName = Nothing

      AddHandler mPrintDocument.PrintPage, AddressOf CentralizedGiftcard_PrintPage
      For Each StringRef In ls2
        mGiftCardNo = StringRef
        mPrintDocument.Print()
      Next
    End If

  End Sub
'**************************************************************************************************

  Public Sub PrintGiftcard(ByVal giftcardNo As String,
                           ByVal printer As String,
                           ByVal Centralized As Boolean,
                           Optional ByVal withDetails As Boolean = False)
    If mSetup Is Nothing Then mSetup = New Setup
    If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
    ' Requesting details turns the summary setting back on in mSetupPrinting, and it stays on for
    ' later calls using the same object.
    If withDetails AndAlso mSetupPrinting.DoNotPrintGiftCardSummary Then mSetupPrinting.DoNotPrintGiftCardSummary = False
    If mSetup.LocalLogo IsNot Nothing Then
      mImage = mSetup.LocalLogo
    Else
      mImage = mSetup.Logo
    End If

    mGiftCardNo = giftcardNo

    If String.IsNullOrWhiteSpace(printer) OrElse Setup.SharedCashPrinter = printer Then
      If OposPrinter.IsActive Then
        If Centralized Then
          CentralizedGiftcard_OPOS(OposPrinter.Printer)
        Else
          Giftcard_OPOS(OposPrinter.Printer)
        End If


        Exit Sub
      End If
    End If

    mPrintDocument = New Drawing.Printing.PrintDocument

    mPrintDocument.PrintController = New Drawing.Printing.StandardPrintController
    mPrintDocument.DocumentName = "Gavekort"

    ' A blank printer name falls back to the configured cash printer, if one is set; otherwise the
    ' default printer is used.
    If String.IsNullOrWhiteSpace(printer) Then
      If String.IsNullOrWhiteSpace(mSetup.CashPrinter) = False Then
        mPrintDocument.PrinterSettings.PrinterName = mSetup.CashPrinter
      End If
    Else
      mPrintDocument.PrinterSettings.PrinterName = printer
    End If
    If mPrintDocument.PrinterSettings.IsValid = False Then mPrintDocument.PrinterSettings.PrinterName = Nothing

    If Centralized Then
      AddHandler mPrintDocument.PrintPage, AddressOf CentralizedGiftcard_PrintPage
    Else
      AddHandler mPrintDocument.PrintPage, AddressOf Giftcard_PrintPage
    End If


    mPrintDocument.Print()
  End Sub
End Class
