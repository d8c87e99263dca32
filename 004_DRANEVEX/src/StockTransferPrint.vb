' Draws a stock transfer order onto as many printed pages as it needs, resuming each page where
' the last one stopped. The constructor picks the printer and fonts, and OnBeginPrint zeroes the
' position counters before the first page. OnPrintPage then runs once per page: it draws the
' header and column headings, then as many order lines and serial numbers as fit above the footer
' start returned by PrintHelper.PrintCompanyInfoAtBottom. Progress is kept in mCurrentLine,
' mCurrentPos and mCurrentSubLine between calls, and HasMorePages is set whenever the page runs
' out of room.
Public Class StockTransferPrint
    Inherits Printing.PrintDocument
    
    ''' <summary>
    ''' Supplies the company name and logo for the header and is passed to PrintHelper for the
    ''' footer.
    ''' </summary>
    Private mSetup As New Setup
    ''' <summary>
    ''' Pages printed so far in the current job, reset by OnBeginPrint and incremented at the start
    ''' of every page.
    ''' </summary>
    Private mPageCount As Integer
    ''' <summary>
    ''' Index into mOrder.OrderLines of the line being printed; it survives between OnPrintPage
    ''' calls so the next page resumes at this line.
    ''' </summary>
    Private mCurrentLine As Integer
    ''' <summary>
    ''' Part of the current order line still to print: 0 is the article row and 1 is its serial
    ''' numbers; reaching 2 ends the line.
    ''' </summary>
    Private mCurrentPos As Integer
    ''' <summary>
    ''' Index of the next serial number within the current line, so a serial list cut by a page
    ''' break carries on from this index; reset to 0 whenever mCurrentPos advances.
    ''' </summary>
    Private mCurrentSubLine As Integer
    Private mLrgFont As Font
    Private mBldFont As Font
    Private mStdFont As Font
    Private mOrder As StockTransferOrder
    
    Public Sub New(ByVal Printer As String, ByVal order As StockTransferOrder)
        mOrder = order
        Me.PrinterSettings.PrinterName = Printer
        mStdFont = New Font("Calibri", 11, FontStyle.Regular)
        ' If Calibri is not installed, the created font reports another family name, so Arial one
        ' point smaller is used instead; the same check repeats for the bold and large fonts.
        If mStdFont.Name <> "Calibri" Then mStdFont = New Font("Arial", 10, FontStyle.Regular)
        mBldFont = New Font("Calibri", 11, FontStyle.Bold)
        If mBldFont.Name <> "Calibri" Then mBldFont = New Font("Arial", 10, FontStyle.Bold)
        mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
        If mLrgFont.Name <> "Calibri" Then mLrgFont = New Font("Arial", 15, FontStyle.Regular)
    End Sub
    
    ''' <summary>
    ''' The counters are reset at the start of every print job, so the same document object can be
    ''' printed again from the first line instead of from where the last job ended.
    ''' </summary>
    Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
        'Start new page count
        mPageCount = 0
        'We start on line 0
        mCurrentLine = 0
        'We start on pos on line 0
        mCurrentPos = 0
        'We start on subline 0
        mCurrentSubLine = 0
        'Run base method
        MyBase.OnBeginPrint(e)
    End Sub
    
    Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        'Run base method
        MyBase.OnPrintPage(e)
        'Get footer start
        Dim footerStart As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)
        'Get width 
        Dim PrintWidth As Single = e.PageSettings.PrintableArea.Width
        'Flag first page
        mPageCount += 1
        'Top
        Dim top As Integer = 10
        'Print Logo
        If mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, top)
        Else
            ' The logo is scaled to a height of 80 with its aspect ratio kept; e.g. a 300x100
            ' image becomes 240x80.
            Dim iHeight As Integer = 80
            Dim iWidth As Integer = CInt(iHeight * mSetup.Logo.Width / mSetup.Logo.Height)
            ' Wide logos are capped at 260 wide and the height is recomputed; e.g. a 400x100 image
            ' gives width 320, so it becomes 260x65.
            If iWidth > 260 Then
                iWidth = 260
                iHeight = CInt(iWidth * mSetup.Logo.Height / mSetup.Logo.Width)
            End If
            Dim iLeft As Integer = 0
            e.Graphics.DrawImage(mSetup.Logo, New RectangleF(iLeft, top, iWidth, iHeight))
        End If
        'Increment top
        top = 30
        e.Graphics.DrawString("Lageroverføring " & CStr(mOrder.ID), mBldFont, Brushes.Black, PrintWidth - 250, top)
        'Increment top
        top = CInt(top + mBldFont.GetHeight(e.Graphics))
        '...Time stamp
        e.Graphics.DrawString("Tidspunkt:", mStdFont, Brushes.Black, PrintWidth - 250, top)
        e.Graphics.DrawString(mOrder.OrderDate.ToString("g"), mStdFont, Brushes.Black, New RectangleF(PrintWidth - 180, top, 180, mStdFont.GetHeight(e.Graphics)))
        'Increment top
        top = CInt(top + mStdFont.GetHeight(e.Graphics))
        '...Employee
        e.Graphics.DrawString("Vår ref:", mStdFont, Brushes.Black, PrintWidth - 250, top)
        e.Graphics.DrawString(mOrder.Employee.Name, mStdFont, Brushes.Black, New RectangleF(PrintWidth - 180, top, 180, mStdFont.GetHeight(e.Graphics)))
        '...From location
        'Increment top
        top = CInt(top + mStdFont.GetHeight(e.Graphics))
        e.Graphics.DrawString("Fra lager:", mStdFont, Brushes.Black, PrintWidth - 250, top)
        ' A location with ID 0 is printed as "(Standard)" instead of its name.
        If mOrder.FromLocation.ID = 0 Then
            e.Graphics.DrawString("(Standard)", mStdFont, Brushes.Black, New RectangleF(PrintWidth - 180, top, 180, mStdFont.GetHeight(e.Graphics)))
        Else
            e.Graphics.DrawString(mOrder.FromLocation.Name, mStdFont, Brushes.Black, New RectangleF(PrintWidth - 180, top, 180, mStdFont.GetHeight(e.Graphics)))
        End If
        '...To location
        'Increment top
        top = CInt(top + mStdFont.GetHeight(e.Graphics))
        e.Graphics.DrawString("Til lager:", mStdFont, Brushes.Black, PrintWidth - 250, top)
        If mOrder.ToLocation.ID = 0 Then
            e.Graphics.DrawString("(Standard)", mStdFont, Brushes.Black, New RectangleF(PrintWidth - 180, top, 180, mStdFont.GetHeight(e.Graphics)))
        Else
            e.Graphics.DrawString(mOrder.ToLocation.Name, mStdFont, Brushes.Black, New RectangleF(PrintWidth - 180, top, 180, mStdFont.GetHeight(e.Graphics)))
        End If
        'Increment top
        top = CInt(top + mStdFont.GetHeight(e.Graphics))
        '...Add some space
        top += 5
        'If we had a logo..
        If Not mSetup.Logo Is Nothing Then
            'Adjust top if we print logo
            If top < 95 Then top = 95
        End If
        'Color background
        e.Graphics.FillRectangle(Brushes.Beige, 0, top, PrintWidth, mStdFont.GetHeight(e.Graphics))
        '...Calculate max goods no length
        Dim GoodsNoWidth As Single = e.Graphics.MeasureString("Varenr", mStdFont).Width
        ' Scratch width reused for measuring article numbers and, later, serial numbers.
        Dim corWidth As Single
        'Max lines on page
        
        Dim maxLinesOnPage As Integer = CInt(Math.Floor(CDec((footerStart - top - mStdFont.GetHeight(e.Graphics) - 5) / (mStdFont.GetHeight(e.Graphics) + 10))))

        ' maxLinesOnPage estimates the rows that fit below the headings, allowing row height plus
        ' 10 each; e.g. footerStart 1000, top 100 and height 18 give floor(877 / 28) = 31. Near
        ' the end it is clamped to the lines that remain, so the measuring loop below stays inside
        ' OrderLines.
        If mCurrentLine + maxLinesOnPage > mOrder.OrderLines.Count Then
            maxLinesOnPage = mOrder.OrderLines.Count - mCurrentLine
        End If

        ' The article number column is widened to the widest article number expected on this page,
        ' with "Varenr" as the minimum width.
        For n As Integer = mCurrentLine To mCurrentLine + maxLinesOnPage - 1
            '...adjustment
            corWidth = e.Graphics.MeasureString(mOrder.OrderLines(n).ArticleNo, mStdFont).Width
            If corWidth > GoodsNoWidth Then GoodsNoWidth = corWidth
        Next

        '...Print headers
        e.Graphics.DrawString("Varenr", mStdFont, Brushes.Black, 0, top)
        ' The description column starts 10 units after the widest article number found above.
        e.Graphics.DrawString("Beskrivelse", mStdFont, Brushes.Black, GoodsNoWidth + 10, top)
        e.Graphics.DrawString("Antall", mStdFont, Brushes.Black, New Rectangle(CInt(PrintWidth - 80), top, 80, CInt(mStdFont.GetHeight(e.Graphics))), PrintHelper.Right)
        top = CInt(top + mStdFont.GetHeight(e.Graphics))
        '...draw a line
        e.Graphics.DrawLine(Pens.Black, 0, top, PrintWidth, top)
        '...Add some space
        top += 5
        '...Loop all lines
        Do While mCurrentLine < mOrder.OrderLines.Count
            ' Prints the article row (pos 0) and then its serial numbers (pos 1), checking for
            ' room before drawing, so a page break can fall between them or inside the serial
            ' list.
            Do While mCurrentPos < 2
                Select Case mCurrentPos
                    Case 0
                        '...We may need to print
                        If top + mStdFont.GetHeight(e.Graphics) > footerStart Then
                            ' The exit happens before anything is drawn and leaves mCurrentPos at
                            ' 0, so the whole article row is printed on the next page.
                            e.HasMorePages = True
                            Exit Sub
                        End If
                        '...Print Articleno
                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).ArticleNo, mStdFont, Brushes.Black, 0, top)
                        '...Print description
                        e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Description, mStdFont, Brushes.Black, New RectangleF(GoodsNoWidth + 10, top, PrintWidth - 80 - GoodsNoWidth, mStdFont.GetHeight(e.Graphics)))
                        '...Print amount 
                        e.Graphics.DrawString(CStr(mOrder.OrderLines(mCurrentLine).Count), mStdFont, Brushes.Black, New RectangleF(PrintWidth - 80, top, 80, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
                        '...Increment top
                        top = CInt(top + mStdFont.GetHeight(e.Graphics))
                    Case 1
                        '...Serial numbers on lines or boxes
                        If mCurrentSubLine < mOrder.OrderLines(mCurrentLine).SerialNumbers.Count Then
                            '...We may need to print
                            If top + mStdFont.GetHeight(e.Graphics) > footerStart Then
                                e.HasMorePages = True
                                Exit Sub
                            End If
                            '...Find max length of sublines
                            Dim sColumn As Integer = 0
                            Dim SubLineWidth As Single
                            ' The column width is measured only over the serial numbers still to
                            ' print from mCurrentSubLine onward, so it can differ on a
                            ' continuation page.
                            For n As Integer = mCurrentSubLine To mOrder.OrderLines(mCurrentLine).SerialNumbers.Count - 1
                                corWidth = e.Graphics.MeasureString(mOrder.OrderLines(mCurrentLine).SerialNumbers(n).SerialNumber, mStdFont).Width
                                If corWidth > SubLineWidth Then SubLineWidth = corWidth
                            Next
                            'Determine max columns
                            Dim sMaxColumns As Integer = CInt(Math.Floor(CDec((PrintWidth - 80 - GoodsNoWidth) / (SubLineWidth + 10))))
                            '...Loop sublines
                            Do While mCurrentSubLine < mOrder.OrderLines(mCurrentLine).SerialNumbers.Count
                                '...Print subline
                                e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).SerialNumbers(mCurrentSubLine).SerialNumber, mStdFont, Brushes.Black, GoodsNoWidth + 10 + (sColumn * SubLineWidth), top)
                                '...Increment column
                                sColumn += 1
                                ' Serial numbers fill sMaxColumns columns across the description
                                ' area, then wrap to a new row; e.g. PrintWidth 800, GoodsNoWidth
                                ' 60 and widest serial 90 give floor(660 / 100) = 6 columns.
                                If sColumn = sMaxColumns Then
                                    sColumn = 0
                                    '...Increment top
                                    top = CInt(top + mStdFont.GetHeight(e.Graphics))
                                    '...We may need to print
                                    If top + mStdFont.GetHeight(e.Graphics) > footerStart Then
                                        e.HasMorePages = True
                                        Exit Sub
                                    End If
                                End If
                                '...Next subline
                                mCurrentSubLine += 1
                            Loop
                            '...Check if 
                            If sColumn > 0 Then
                                ' A partly filled last row still needs its height added, so the
                                ' next article row does not overlap it.
                                top = CInt(top + mStdFont.GetHeight(e.Graphics))
                                '...We may need to print
                                If top + mStdFont.GetHeight(e.Graphics) > footerStart Then
                                    e.HasMorePages = True
                                    Exit Sub
                                End If
                            End If
                        End If
                End Select
                '...Next pos
                mCurrentPos += 1
                '...Reset subline start
                mCurrentSubLine = 0
            Loop
            '...Next line
            mCurrentPos = 0
            ' When every line has been printed, the loop ends without setting HasMorePages, so the
            ' page just drawn is the last one.
            mCurrentLine += 1
        Loop

    End Sub
    
End Class
