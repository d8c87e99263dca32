' Gathers a batch of orders into one printable document, totals its amounts, picks a page-drawing
' handler and a culture, and builds payment reference numbers and folding marks for the page
' handlers. InitInvoiceForPrint must run before printing, because it resets and refills the shared
' fields that the page handlers read. GenerateKid fills a layout's customer and invoice runs and
' appends a check digit. mPrintFoldingMark is called while a page is drawn.
Imports System.Net.Mail
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class PrintInvoice

    Private Sub InitInvoiceForPrint()
        ' A new document on each call keeps the PrintPage handler added below from being
        ' attached twice.
        mPrintDocument = New Printing.PrintDocument()
        ' Left, right, top and bottom margins in hundredths of an inch; OriginAtMargins moves
        ' the drawing origin to the top-left margin corner, which mPrintFoldingMark offsets
        ' against.
        mPrintDocument.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(40, 40, 40, 71)
        mPrintDocument.OriginAtMargins = True

        If mOrders.Count > 1 Then
            mOrders.Sort(AddressOf SortOrders)
        End If

        ' Only the first order after sorting is checked: its due date counts as manual when it
        ' differs from the date its customer's payment term gives for its invoice date.
        If mOrders.Item(0).DueDate <> mOrders(0).Customer.PaymentTerm.GetDueDate(mOrders(0).InvoiceDate) Then
            mManualDueDate = True
        Else
            mManualDueDate = False
        End If

        ' All totals are reset, so calling this again rebuilds them instead of adding to
        ' earlier results.
        mVatSpecification.Clear()
        mNetAmount = 0
        mVatAmount = 0
        mAmount = 0
        mInvoiceFeeAmount = 0
        mMultipleCustomers = False
        Dim mCustomerNumber As Integer = mOrders(0).Customer.ID

        For Each order As Order In mOrders
            If mCustomerNumber <> order.Customer.ID Then
                mMultipleCustomers = True
            End If
            mVatAmount += order.VatAmount
            mNetAmount += order.NetAmount
            mInvoiceFeeAmount += order.InvoiceFeeAmount
            For Each vatSpecification As VatSpecification In order.VatSpecification
                If vatSpecification.VatType = VatTypeEnum.NotDecuctable Then
                    ' The first specification for a key is stored as it is, and each later one
                    ' with the same key is passed to that stored entry's add.
                    If mVatSpecification.ContainsKey(-1) Then
                        mVatSpecification.Item(-1).add(vatSpecification)
                    Else
                        mVatSpecification.Add(-1, vatSpecification)
                    End If
                Else
                    If mVatSpecification.ContainsKey(vatSpecification.Percentage) Then
                        mVatSpecification.Item(vatSpecification.Percentage).add(vatSpecification)
                    Else
                        mVatSpecification.Add(vatSpecification.Percentage, vatSpecification)
                    End If
                End If
            Next
        Next
        mAmount = mVatAmount + mNetAmount

        ' A negative total names the document as a credit note; zero or more counts as an
        ' invoice.
        If mAmount < 0 Then
            mPrintDocument.DocumentName = "Kreditnota"
        Else
            mPrintDocument.DocumentName = "Faktura"
        End If

        Select Case mOrders(0).GetCustomer.InvoiceLayout
            Case InvoiceLayout.NoGiro
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPageNoGiro
            Case InvoiceLayout.WithGiro
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPage
            Case InvoiceLayout.NoGiro2
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPageNoGiro2

            ' Unlisted layouts use the same handler as NoGiro2.
            Case Else
                AddHandler mPrintDocument.PrintPage, AddressOf mPrintDocument_PrintPageNoGiro2
        End Select

        mCulture = RegionalInfo.GetCultureInfo(mOrders(0).GetCustomer.Language)

        mAllLinesHidden = False
        ' Checked only for a zero total: the flag stays true only when every line of every
        ' order has a hidden article and a zero amount. The first visible or non-zero line
        ' clears it and leaves both loops.
        If mAmount = 0 Then
            mAllLinesHidden = True
            For Each o As Order In mOrders
                For Each ol As OrderLine In o.OrderLines
                    If ol.Article.HideOnInvoice = False OrElse ol.Amount <> 0 Then
                        mAllLinesHidden = False
                        Exit For
                    End If
                Next
                If mAllLinesHidden = False Then
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Function GenerateKid(KIDLayout As String, CustomerNo As String, InvoiceNo As String, OCRMod11 As Boolean) As String
        Dim mP, mPos, mNum As Integer

        If String.IsNullOrEmpty(KIDLayout) Then
            Return String.Empty
        End If
        ' Each pass of a loop fills the first remaining run of K (or F) letters with the
        ' left-padded number. For example, layout "kkkff" with customer "12" and invoice "7"
        ' becomes "012FF", then "01207", and gets a check digit appended.
        GenerateKid = UCase(KIDLayout)
        Do While InStr(GenerateKid, "K") > 0      '2014-08-12 InStr() byts ut mot Instr(,)
            mP = InStr(GenerateKid, "K")
            mPos = 0
            For mNum = mP To Len(GenerateKid)
                If Mid(GenerateKid, mNum, 1) <> "K" Then
                    mPos = mNum - mP
                    Exit For
                End If
            Next
            ' A run that reaches the end of the string leaves mPos at zero, so its length is
            ' measured to the end.
            If mPos = 0 Then
                mPos = Len(GenerateKid) - mP + 1
            End If
            ' The Mid statement replaces at most mPos characters, so a number longer than its
            ' run is cut to its leftmost characters.
            Mid(GenerateKid, mP, mPos) = CustomerNo.PadLeft(mPos, "0"c)
        Loop
        Do While InStr(GenerateKid, "F") > 0      '2014-08-12 InStr() byts ut mot Instr(,)
            mP = InStr(GenerateKid, "F")
            mPos = 0
            For mNum = mP To Len(GenerateKid)
                If Mid(GenerateKid, mNum, 1) <> "F" Then
                    mPos = mNum - mP
                    Exit For
                End If
            Next
            If mPos = 0 Then
                mPos = Len(GenerateKid) - mP + 1
            End If
            Mid(GenerateKid, mP, mPos) = InvoiceNo.PadLeft(mPos, "0"c)
        Loop
        If OCRMod11 Then
            GenerateKid = GenerateKid + CheckDigit11(GenerateKid)
        Else
            GenerateKid = GenerateKid + CheckDigit10(GenerateKid)
        End If
    End Function

    Private Sub mPrintFoldingMark(e As PrintPageEventArgs, originAtMargins As Boolean)
        If mSetupPrinting.InvoiceFoldingMark Then
            If originAtMargins Then
                ' Draws a 5-unit tick a third of the way down the page; subtracting the margin
                ' bounds undoes the margin origin so the tick sits 23 units from the page
                ' edge.
                e.Graphics.DrawLine(Pens.Black, 23 - e.MarginBounds.Left, (e.Graphics.VisibleClipBounds.Height / 3) - e.MarginBounds.Top, 28 - e.MarginBounds.Left, (e.Graphics.VisibleClipBounds.Height / 3) - e.MarginBounds.Top)
            Else
                e.Graphics.DrawLine(Pens.Black, 0, (e.Graphics.VisibleClipBounds.Height / 3), 5, (e.Graphics.VisibleClipBounds.Height / 3))
            End If
        End If
    End Sub

End Class
