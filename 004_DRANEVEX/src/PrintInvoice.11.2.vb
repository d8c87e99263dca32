' Works out where each column of a printed invoice goes and records printed pages as metafiles.
' CalculateColumnWidths measures every order line, order total, customer subtotal and column
' heading with the page Graphics and keeps the widest value per column. It then puts article
' number and description at the left and packs the other columns leftwards from rightMargin.
' DalbetiaPrintController is a PrintController that draws each page into an EMF+ metafile instead
' of sending it to a device. The recorded pages are collected for GetPreviewPageInfo.
Imports PELLANOR
Imports System.Drawing.Printing

Partial Public Class PrintInvoice

    ''' <summary>
    ''' Callbacks of this type receive a single status text.
    ''' </summary>
    Public Delegate Sub StatusChangedEventHandler(ByVal Status As String)

#Region "Calculation of columns widths"
    ''' <summary>
    ''' Needs at least one order, since orders(0) is read for the VAT choice; an empty list throws.
    ''' The m...Width fields are only ever raised here, never lowered, so whatever they hold on
    ''' entry acts as a minimum.
    ''' </summary>
    Private Sub CalculateColumnWidths(ByVal orders As List(Of Order), ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal Culture As Globalization.CultureInfo, ByVal rightMargin As Integer)

        Dim WidthTemp As Single

        'Avgör om fakturan skall skrivas ut med snitt- eller radpriser/-värden.
        If mSetupPrinting.InvoiceWithVat OrElse orders(0).GetCustomer.InvoiceWithVat Then
            ' Headings show gross values when either the print setup or the first order's customer
            ' asks for VAT-inclusive invoices.
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PriceWithTax", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("AmountWithTax", Culture)
        Else
            mPriceText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Price", Culture)
            mAmountText = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Amount", Culture)
        End If

        'Bredden på texten Serienr.
        mSerialNoTextWidth = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture), StdFont).Width

        'Beräkna de maximala textbredderna i minst en körning
        Dim CustomerID As Integer = 0
        Dim OrderAmount As Decimal
        Dim HasZeroDiscount As Boolean

        ' Units are cached for the measuring loop and cleared in Finally, so the cache is emptied
        ' even when measuring throws.
        Cache(Of Unit).FillCache(New SmartList(Of Unit)(True))
        Try
            'Kalkyl över texters längd skall kunna göras både i standard- och krediteringsfakturor.
            For Each Order As Order In orders

                ' Every line widens its columns, so the widest value across all orders decides
                ' each column.
                For Each OrderLine As OrderLine In Order.OrderLines

                    'Bredd för artikelnummer.
                    WidthTemp = e.Graphics.MeasureString(OrderLine.ArticleNo, LineFont).Width
                    If WidthTemp > mArticleNoWidth Then mArticleNoWidth = WidthTemp

                    'Bredd för antal.
                    WidthTemp = e.Graphics.MeasureString(OrderLine.Count.ToString("0.###", Culture), StdFont).Width
                    If WidthTemp > mCountWidth Then mCountWidth = WidthTemp

                    'Bredd för enhet.
                    WidthTemp = e.Graphics.MeasureString(OrderLine.Article.Unit.Name, StdFont).Width
                    If WidthTemp > mUnitWidth Then mUnitWidth = WidthTemp

                    'Bredd för styckpris och radsumma. Kolumnbredderna skall räknas om efter om vi har med moms eller inte.
                    If mSetupPrinting.InvoiceWithVat OrElse Order.GetCustomer.InvoiceWithVat OrElse OrderLine.VatBase = VatBase.Contribution Then

                        'Styckpris med moms.
                        WidthTemp = e.Graphics.MeasureString(Order.GetCurrencyValue(OrderLine.Price).ToString("n", Culture), StdFont).Width
                        If WidthTemp > mPriceWidth Then mPriceWidth = WidthTemp

                        'Radsumma med moms.
                        WidthTemp = e.Graphics.MeasureString(Order.GetCurrencyValue(OrderLine.Amount).ToString("n", Culture), StdFont).Width
                        If WidthTemp > mAmountWidth Then mAmountWidth = WidthTemp

                    Else

                        'Styckpris utan moms.
                        WidthTemp = e.Graphics.MeasureString(Order.GetCurrencyValue(OrderLine.NetPrice).ToString("n", Culture), StdFont).Width
                        If WidthTemp > mPriceWidth Then mPriceWidth = WidthTemp

                        'Radsumma utan moms.
                        WidthTemp = e.Graphics.MeasureString(Order.GetCurrencyValue(OrderLine.NetAmount).ToString("n", Culture), StdFont).Width
                        If WidthTemp > mAmountWidth Then mAmountWidth = WidthTemp

                    End If

                    'Om rabatt finns..
                    If OrderLine.Discount <> 0 Then
                        ' With this format a discount of 12.5 prints as "12.5%".
                        WidthTemp = e.Graphics.MeasureString(OrderLine.Discount.ToString("#.##'%'", Culture), StdFont).Width
                        If WidthTemp > mDiscountWidth Then mDiscountWidth = WidthTemp
                    Else
                        ' A zero discount is not measured here; it only flags that the configured
                        ' zero-discount text may need room later.
                        HasZeroDiscount = True
                    End If

                Next

                ' mOrders is the class field, not the orders parameter; the order total is
                ' measured when lines are grouped or more than one order is printed.
                If (Order.Customer.GroupInvoiceWithoutLines OrElse mOrders.Count > 1) Then
                    'Beräkna beloppet för ordern. Välj standardvaluta eller faktureringsvaluta.
                    WidthTemp = e.Graphics.MeasureString(Order.GetCurrencyValue(Order.Amount).ToString("n", Culture), StdFont).Width
                    If WidthTemp > mAmountWidth Then mAmountWidth = WidthTemp
                End If

                If mMultipleCustomers Then

                    ' The running total restarts whenever the customer ID changes, so it is a
                    ' per-customer subtotal only if the orders of one customer come one after
                    ' another. Orders A 100, A 50, B 30 measure 100, 150, then 30.
                    If CustomerID <> Order.Customer.ID Then OrderAmount = 0
                    CustomerID = Order.Customer.ID

                    OrderAmount += Order.Amount

                    ' Subtotals are measured in BldFont, as they may print wider than StdFont.
                    WidthTemp = e.Graphics.MeasureString(Order.GetCurrencyValue(OrderAmount).ToString("n", Culture), BldFont).Width
                    If WidthTemp > mAmountWidth Then mAmountWidth = WidthTemp

                End If

            Next
        Catch
            Throw
        Finally
            Cache(Of Unit).ClearCache()
        End Try


        ' An empty InvoiceZeroDiscountString leaves zero-discount lines adding no width.
        If HasZeroDiscount AndAlso mSetupPrinting.InvoiceZeroDiscountString <> String.Empty Then
            WidthTemp = e.Graphics.MeasureString(mSetupPrinting.InvoiceZeroDiscountString, StdFont).Width
            If WidthTemp > mDiscountWidth Then mDiscountWidth = WidthTemp
        End If

        'Beräkna de maximala textbredderna för kolumnrubrikerna och liknande texter.
        WidthTemp = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ArticleNo", Culture), StdFont).Width
        If WidthTemp > mArticleNoWidth Then mArticleNoWidth = WidthTemp

        WidthTemp = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Description", Culture), StdFont).Width
        If WidthTemp > mDescriptionWidth Then mDescriptionWidth = WidthTemp

        WidthTemp = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Count", Culture), StdFont).Width
        If WidthTemp > mCountWidth Then mCountWidth = WidthTemp

        WidthTemp = e.Graphics.MeasureString(mPriceText, StdFont).Width
        If WidthTemp > mPriceWidth Then mPriceWidth = WidthTemp

        ' The Discount heading is measured only if some discount text was measured, so a
        ' discount-free invoice keeps mDiscountWidth at zero and, further down, gets no discount
        ' column.
        If mDiscountWidth > 0 Then
            WidthTemp = e.Graphics.MeasureString(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Discount", Culture), StdFont).Width
            If WidthTemp > mDiscountWidth Then mDiscountWidth = WidthTemp
        End If

        WidthTemp = e.Graphics.MeasureString(mAmountText, StdFont).Width
        If WidthTemp > mAmountWidth Then mAmountWidth = WidthTemp

        'Beräkna de totala bredderna.
        WidthTemp = 0
        ' Only article number and description are placed from the left; the remaining columns are
        ' stacked right to left from rightMargin.
        With Me
            .mArticleNoPos = WidthTemp
            WidthTemp += .mArticleNoWidth + 10
            .mDescriptionPos = WidthTemp

            'Beräkna positionen för totalvärde som högerställd text.
            WidthTemp = rightMargin

            'Vatposition
            If (mVatSpecification.Count > 1) Then
                ' The VAT column exists only with more than one VAT specification and is sized by
                ' the text "25" in StdFont.
                .mVatWidth = e.Graphics.MeasureString("25", StdFont).Width
                .mVatPos = WidthTemp - .mVatWidth
                WidthTemp = .mVatPos - 10
            End If

            ' Example without a VAT column: rightMargin 700 and amount width 80 give mAmountPos
            ' 620, leaving 600 for the next column.
            .mAmountPos = WidthTemp - .mAmountWidth
            WidthTemp = .mAmountPos - 20

            ' Continuing the example, discount 40 sits at 560, price 60 at 490, unit 30 at 450 and
            ' count 20 at 420, leaving 410 as the description's right edge.
            If .mDiscountWidth > 0 Then
                .mDiscountPos = WidthTemp - .mDiscountWidth
                WidthTemp = .mDiscountPos - 10
            End If

            .mPricePos = WidthTemp - .mPriceWidth
            WidthTemp = .mPricePos - 10

            ' A unit column gets no space when no unit name had any width.
            If .mUnitWidth > 0 Then
                .mUnitPos = WidthTemp - .mUnitWidth
                WidthTemp = .mUnitPos - 10
            End If


            ' Description takes whatever is left, e.g. 410 minus mDescriptionPos 60 gives 350;
            ' narrow pages can make this negative.
            .mCountPos = WidthTemp - .mCountWidth
            WidthTemp = .mCountPos - 10

            'Sätt total bredd för beskrivningskolumnen.
            .mDescriptionWidth = WidthTemp - .mDescriptionPos
        End With
    End Sub
#End Region
End Class

''' <summary>
''' A controller meant for real printing (IsPreview is False) that still records pages as metafiles,
''' much like a preview controller.
''' </summary>
Public Class DalbetiaPrintController
    Inherits PrintController

    ''' <summary>
    ''' Pages are only appended and the list is created once in the constructor, so a second print
    ''' run adds to the pages of the first.
    ''' </summary>
    Private pages As List(Of PreviewPageInfo)
    ''' <summary>
    ''' Screen Graphics whose device context is the reference for every page metafile; it lives from
    ''' OnStartPrint to OnEndPrint.
    ''' </summary>
    Private osbg As Drawing.Graphics
    Private hdc As IntPtr
    ''' <summary>
    ''' Graphics of the page being drawn; replaced in each OnStartPage and disposed in OnEndPage.
    ''' </summary>
    Private graphics As Drawing.Graphics
    Public Sub New()
        pages = New List(Of PreviewPageInfo)
    End Sub

    Public Overrides ReadOnly Property IsPreview() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub OnStartPrint(ByVal document As System.Drawing.Printing.PrintDocument,
            ByVal e As System.Drawing.Printing.PrintEventArgs)
        ' Passing IntPtr.Zero gives a Graphics for the screen, whose HDC is then held for the
        ' whole job.
        osbg = Drawing.Graphics.FromHwndInternal(IntPtr.Zero)
        hdc = osbg.GetHdc()
    End Sub

    Public Overrides Function OnStartPage(ByVal document As System.Drawing.Printing.PrintDocument,
                    ByVal e As System.Drawing.Printing.PrintPageEventArgs) As System.Drawing.Graphics

        Dim pgsize As Drawing.Size = e.PageBounds.Size
        ' PageBounds is in display units, hundredths of an inch, so 850 x 1100 becomes 21590 x
        ' 27940 hundredths of a millimetre.
        Dim pgsizemm As Size = Drawing.Printing.PrinterUnitConvert.Convert(pgsize,
                    Drawing.Printing.PrinterUnit.Display,
                    Drawing.Printing.PrinterUnit.HundredthsOfAMillimeter)

        ' 4. Create the metafile for recording, using the Graphics context (hdc) as reference device.
        Dim metafile As New Drawing.Imaging.Metafile(hdc,
                    New Drawing.Rectangle(0, 0, pgsizemm.Width, pgsizemm.Height),
                    Drawing.Imaging.MetafileFrameUnit.Millimeter,
                    Drawing.Imaging.EmfType.EmfPlusOnly)

        ' 5. Add a new preview page info to the collection, one for each new page
        Dim ppi As New PreviewPageInfo(metafile, pgsize)
        ' The page is stored before drawing starts; drawing later goes straight into the same
        ' metafile object.
        pages.Add(ppi)

        ' 6. Draw on the metafile with new Graphics object.
        graphics = Drawing.Graphics.FromImage(metafile)

        ' Scale the graphics to the correct resolution.
        Dim mfh As Drawing.Imaging.MetafileHeader = metafile.GetMetafileHeader()
        ' Scaling by the metafile's DPI before switching PageUnit to Display makes the caller's
        ' coordinates line up with the recorded frame.
        graphics.ScaleTransform(mfh.DpiX, mfh.DpiY)

        ' Set the graphics to display units, i.e. 100ths of inch.
        graphics.PageUnit = Drawing.GraphicsUnit.Display
        graphics.SetClip(New Drawing.RectangleF(0, 0,
                    pgsizemm.Width,
                    pgsizemm.Height))

        ' When the document wants its origin at the margins, the default page settings' left and
        ' top margins are moved into the transform, so drawing at 0,0 lands inside the margins.
        If (graphics IsNot Nothing) AndAlso document.OriginAtMargins Then
            ' Adjust the origin of the graphics object to 
            ' the top-left corner of the printable area.
            graphics.TranslateTransform(document.DefaultPageSettings.Margins.Left,
                    document.DefaultPageSettings.Margins.Top)
        End If

        graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        graphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias

        ' The returned Graphics is what the PrintPage handler draws on.
        Return graphics

    End Function

    Public Overrides Sub OnEndPage(ByVal document As System.Drawing.Printing.PrintDocument,
        ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' Disposing the Graphics ends recording for the page; the metafile stays in the page list.
        graphics.Dispose()
    End Sub

    Public Overrides Sub OnEndPrint(ByVal document As System.Drawing.Printing.PrintDocument,
             ByVal e As System.Drawing.Printing.PrintEventArgs)
        ' The HDC taken in OnStartPrint must be released before the screen Graphics is disposed.
        osbg.ReleaseHdc()
        osbg.Dispose()
    End Sub

    Public Function GetPreviewPageInfo() As PreviewPageInfo()

        ' Returns a new array, so later pages do not change an array already handed out.
        Return pages.ToArray()

    End Function

End Class
