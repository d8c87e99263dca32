' Prepares and prints invoices or credit notes for the orders in mOrders, through one shared
' PrintDocument. InitInvoiceForPrint must run first: it creates mPrintDocument, sorts the orders
' and totals their amounts and VAT into fields, and attaches the page handler for the customer's
' layout. br then prints that document. GenerateKid builds a digit string from a layout pattern.
' DelDateDelegate fills delivery-date matches in text, and mPrintFoldingMark draws an optional
' margin tick.
Imports System.Drawing.Printing

Partial Public Class PrintInvoice

    ''' <summary>
    ''' Regex match evaluator. Any characters after the first two of the match are parsed as a
    ''' period count, and CInt throws if they aren't numeric. With a count of 2 and weekly
    ''' frequency, it returns the delivery date plus 13 days. With a count of 1 and monthly
    ''' frequency, it returns one month later minus one day.
    ''' </summary>
    Private Function DelDateDelegate(ByVal m As System.Text.RegularExpressions.Match) As String

        If m.Value.Length > 2 Then
            If mSubscriptionOrder.DeliveryDate.HasValue Then
                Dim ret As Date
                Select Case mSubscriptionOrder.OrderTemplate.InvoiceFrequencyType
                    Case InvoiceFrequencyEnum.Week
                        ret = mSubscriptionOrder.DeliveryDate.Value
                        ret = ret.AddDays(7 * CInt(m.Value.Substring(2)) - 1)
                        Return ret.ToShortDateString()
                    Case InvoiceFrequencyEnum.Day
                        ret = mSubscriptionOrder.DeliveryDate.Value
                        ret = ret.AddDays(CInt(m.Value.Substring(2)) - 1)
                        Return ret.ToShortDateString()
                    Case Else
                        ret = mSubscriptionOrder.DeliveryDate.Value
                        ret = ret.AddMonths(CInt(m.Value.Substring(2)))
                        ret = ret.AddDays(-1)
                        Return ret.ToShortDateString()
                End Select
            Else
                ' Without a delivery date, both branches return the same placeholder text instead
                ' of a date.
                Return "<Ikke angitt>"
            End If
        Else
            If mSubscriptionOrder.DeliveryDate.HasValue Then
                Return mSubscriptionOrder.DeliveryDate.Value.ToShortDateString()
            Else
                Return "<Ikke angitt>"
            End If
        End If

    End Function

    ''' <summary>
    ''' Does nothing when Copies is zero or negative. An empty printer name leaves the current
    ''' printer selected. CShort throws when Copies exceeds 32767.
    ''' </summary>
    Private Sub br(ByVal Printer As String, ByVal Copies As Integer)
        If Copies > 0 Then
            If Not String.IsNullOrEmpty(Printer) Then
                mPrintDocument.PrinterSettings.PrinterName = Printer
            End If
            mPrintDocument.PrinterSettings.Copies = CShort(Copies)
            mPrintDocument.Print()
        End If
    End Sub

    ''' <summary>
    ''' Comparison for List.Sort that orders by customer number and breaks ties by order ID, so
    ''' orders for one customer sit together in a fixed order.
    ''' </summary>
    Private Function SortOrders(x As Order, y As Order) As Integer

        Dim res As Integer = x.Customer.CustomerNo.CompareTo(y.Customer.CustomerNo)

        If res = 0 Then
            Return x.ID.CompareTo(y.ID)
        Else
            Return res
        End If

    End Function

    Private Sub InitInvoiceForPrint()

        mPrintDocument = New PrintDocument()

        ' PrintDocument margins are in hundredths of an inch, and the bottom margin is larger than
        ' the others.
        mPrintDocument.DefaultPageSettings.Margins = New Margins(40, 40, 40, 71)

        ' Skriv ut 0,0 fra bildets øverste venstre hjørne
        mPrintDocument.OriginAtMargins = True

        If mOrders.Count > 1 Then
            mOrders.Sort(AddressOf SortOrders)
        End If

        ' Discover if the due dates have been changed after initial processing.
        mManualDueDate = mOrders(0).DueDate.Value <> mOrders(0).Customer.PaymentTerm.GetDueDate(mOrders(0).InvoiceDate.Value)

        ' All totals are reset here, so calling this again doesn't add to the previous run's sums.
        mVatSpecification.Clear()
        mNetAmount = 0
        mVatAmount = 0
        mAmount = 0
        mInvoiceFeeAmount = 0
        mMultipleCustomers = False
        Dim currentCustomerID As Integer = mOrders(0).Customer.ID

        For Each loopOrder As Order In mOrders
            If currentCustomerID <> loopOrder.Customer.ID Then
                mMultipleCustomers = True
            End If
            mVatAmount += loopOrder.VatAmount
            mNetAmount += loopOrder.NetAmount
            mInvoiceFeeAmount += loopOrder.InvoiceFeeAmount

            ' handing vat specification
            For Each vatSpecification As VatSpecification In loopOrder.VatSpecification
                ' Non-deductible VAT lines share key -1, whatever their percentage. All other
                ' lines are grouped by percentage. The first line for a key is stored as is, and
                ' later lines are added into it.
                If vatSpecification.VatType = VatTypeEnum.NotDecuctable Then
                    If mVatSpecification.ContainsKey(-1) Then
                        mVatSpecification(-1).add(vatSpecification)
                    Else
                        mVatSpecification.Add(-1, vatSpecification)
                    End If
                Else
                    If mVatSpecification.ContainsKey(vatSpecification.Percentage) Then
                        mVatSpecification(vatSpecification.Percentage).add(vatSpecification)
                    Else
                        mVatSpecification.Add(vatSpecification.Percentage, vatSpecification)
                    End If
                End If
            Next
        Next

        mAmount = mVatAmount + mNetAmount

        ' Only a negative total sum of VAT and net amount makes the document a credit note. The
        ' invoice fee isn't part of this sum.
        If mAmount < 0 Then
            mPrintDocument.DocumentName = "Kreditnota"
        Else
            mPrintDocument.DocumentName = "Faktura"
        End If

        ' The layout of the first order's customer picks the page handler, and unknown layouts
        ' fall back to NoGiro2. Each call creates a new document, so handlers don't stack up.
        Select Case mOrders(0).GetCustomer().InvoiceLayout
            Case InvoiceLayout.NoGiro
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPageNoGiro
            Case InvoiceLayout.WithGiro
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPage
            Case InvoiceLayout.NoGiro2
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPageNoGiro2
            Case Else
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPageNoGiro2
        End Select

        mCulture = RegionalInfo.GetCultureInfo(mOrders(0).GetCustomer().Language)

    End Sub

    Private Function GenerateKid(ByVal KIDLayout As String, ByVal CustomerNo As String, ByVal InvoiceNo As String, ByVal OCRMod11 As Boolean) As String

        If String.IsNullOrEmpty(KIDLayout) Then
            Return String.Empty
        End If

        ' UCase makes lowercase pattern letters work too. Each run of K's is replaced by the
        ' customer number, left-padded with zeros to the run's length. Each run of F's is replaced
        ' the same way by the invoice number. Example: "KKKFFFF" with customer "12" and invoice
        ' "345" gives "0120345" plus a check digit. A number longer than its run is cut to the
        ' run's length.
        Dim Temp As String = UCase(KIDLayout)
        Dim StartPos As Integer, EndPos As Integer, Len As Integer

        While InStr(Temp, "K") > 0

            Dim TempStartPos As Integer = InStr(Temp, "K")
            Dim TempEndPos As Integer = 0

            For Len = TempStartPos To Temp.Length
                If Mid(Temp, Len, 1) <> "K" Then
                    TempEndPos = Len - TempStartPos
                    Exit For
                End If
            Next
            ' A run that reaches the end of the string never hits the exit test, so its length is
            ' taken as the rest of the string.
            If TempEndPos = 0 Then TempEndPos = Temp.Length - TempStartPos + 1

            Mid(Temp, TempStartPos, TempEndPos) = CustomerNo.PadLeft(TempEndPos, "0"c)

        End While


        While InStr(Temp, "F") > 0

            StartPos = InStr(Temp, "F")
            EndPos = 0

            For Len = StartPos To Temp.Length
                If Mid(Temp, Len, 1) <> "F" Then
                    EndPos = Len - StartPos
                    Exit For
                End If
            Next
            If EndPos = 0 Then EndPos = Temp.Length - StartPos + 1

            Mid(Temp, StartPos, EndPos) = InvoiceNo.PadLeft(EndPos, "0"c)

        End While

        If OCRMod11 Then

            Return Temp & CheckDigit11(Temp)

        Else

            Return Temp & CheckDigit10(Temp)

        End If

    End Function

    Private Sub mPrintFoldingMark(e As PrintPageEventArgs, originAtMargins As Boolean)

        If Not mSetupPrinting.InvoiceFoldingMark Then Return

        ' With the origin at the margins, the margin offsets are subtracted so the tick still
        ' lands 23 to 28 units from the page's left edge, at one third of the page height.
        If originAtMargins Then
            e.Graphics.DrawLine(Pens.Black, CSng(23 - e.MarginBounds.Left), e.Graphics.VisibleClipBounds.Height / 3.0F - e.MarginBounds.Top, CSng(28 - e.MarginBounds.Left), e.Graphics.VisibleClipBounds.Height / 3.0F - e.MarginBounds.Top)
        Else
            e.Graphics.DrawLine(Pens.Black, 0.0F, e.Graphics.VisibleClipBounds.Height / 3.0F, 5.0F, e.Graphics.VisibleClipBounds.Height / 3.0F)
        End If

    End Sub


End Class
