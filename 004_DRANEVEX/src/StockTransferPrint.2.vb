''' <summary>
''' Prints a stock transfer order as a paged document: a header with the logo or company name and
''' the order details, a column heading, then one row per order line followed by that line's serial
''' values laid out in a grid. Paging state lives in fields. mCurrentLine indexes the order line,
''' mCurrentPos chooses between the main row (0) and the serial block (1), and mCurrentSubLine
''' indexes serials within the current line. OnBeginPrint zeroes this state before each print run.
''' OnPrintPage resumes from it on every page, setting HasMorePages and returning when space runs
''' out.
''' </summary>
Public Class StockTransferPrint

    Inherits System.Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Supplies the logo and name drawn in the header and is passed to the footer helper.
    ''' </summary>
    Private mSetup As New Setup()
    Private mPageCount As Integer
    Private mCurrentLine As Integer
    Private mCurrentPos As Integer
    Private mCurrentSubLine As Integer
    Private mLrgFont As Font
    Private mBldFont As Font
    Private mStdFont As Font

    Private mOrder As StockTransferOrder

    ''' <summary>
    ''' Each font asks for Calibri first. If GDI+ substitutes another family, the Name check catches
    ''' it and the font falls back to Arial one point smaller.
    ''' </summary>
    Public Sub New(ByVal Printer As String, order As StockTransferOrder)
        mOrder = order

        Me.PrinterSettings.PrinterName = Printer

        mStdFont = New Font("Calibri", 11, FontStyle.Regular)
        If mStdFont.Name <> "Calibri" Then
            mStdFont = New Font("Arial", 10, FontStyle.Regular)
        End If

        mBldFont = New Font("Calibri", 11, FontStyle.Bold)
        If mBldFont.Name <> "Calibri" Then
            mBldFont = New Font("Arial", 10, FontStyle.Bold)
        End If

        mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
        If mLrgFont.Name <> "Calibri" Then
            mLrgFont = New Font("Arial", 15, FontStyle.Regular)
        End If
    End Sub

    ''' <summary>
    ''' Resetting here lets the same document be printed again from the first page and the first
    ''' order line.
    ''' </summary>
    Protected Overrides Sub OnBeginPrint(e As Printing.PrintEventArgs)
        mPageCount = 0
        mCurrentLine = 0
        mCurrentPos = 0
        mCurrentSubLine = 0

        MyBase.OnBeginPrint(e)
    End Sub


    Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        MyBase.OnPrintPage(e)

        ' The footer is drawn first so that its returned top position can serve as the lower limit
        ' for table rows.
        Dim footerPos As Single = PrintHelper.PrintCompanyInfoAtBottom(e, mSetup, Nothing)

        Dim width As Single = e.PageSettings.PrintableArea.Width

        Dim yPos As Integer
        Dim qtyXPos As Integer
        Dim maxDescrWidth As Single
        Dim width2 As Single
        Dim width1 As Single
        Dim maxlvWidth As Single
        Dim noOfLVPerLine As Integer
        Dim noOfLines As Integer

        mPageCount += 1

        yPos = 10

        If Me.mSetup.Logo Is Nothing Then
            e.Graphics.DrawString(mSetup.Name, mLrgFont, Brushes.Black, 0, yPos)
        Else
            Dim H As Integer = 80
            ' The logo is scaled to 80 high, keeping its aspect ratio; if the width passes 260 it
            ' is clamped and the height is recomputed. For example, a 400x100 logo gives W=320, so
            ' W becomes 260 and H becomes 65.
            Dim W As Integer = (H * Me.mSetup.Logo.Width) / Me.mSetup.Logo.Height
            If W > 260 Then
                W = 260
                H = (W * Me.mSetup.Logo.Height) / Me.mSetup.Logo.Width
            End If
            Dim xPos As Integer = 0
            e.Graphics.DrawImage(Me.mSetup.Logo, New RectangleF(xPos, yPos, W, H))
        End If

        yPos = 30

        ' Header labels sit 250 units left of the printable width's edge; values start at
        ' width-180 and are clipped to a 180-wide rectangle.
        e.Graphics.DrawString("Lageroverføring " & mOrder.ID, mBldFont, Brushes.Black, width - 250, yPos)
        yPos += mBldFont.GetHeight(e.Graphics)

        e.Graphics.DrawString("Tidspunkt:", mStdFont, Brushes.Black, width - 250, yPos)
        e.Graphics.DrawString(mOrder.OrderDate.ToString("g"), mStdFont, Brushes.Black, New RectangleF(width - 180, yPos, 180, mStdFont.GetHeight(e.Graphics)))
        yPos += mStdFont.GetHeight(e.Graphics)

        e.Graphics.DrawString("Vår ref:", mStdFont, Brushes.Black, width - 250, yPos)
        e.Graphics.DrawString(mOrder.Employee.Name, mStdFont, Brushes.Black, New RectangleF(width - 180, yPos, 180, mStdFont.GetHeight(e.Graphics)))
        yPos += mStdFont.GetHeight(e.Graphics)

        e.Graphics.DrawString("Fra lager:", mStdFont, Brushes.Black, width - 250, yPos)
        ' A location ID of 0 is printed as "(Standard)" instead of its name.
        If (mOrder.FromLocation.ID = 0) Then
            e.Graphics.DrawString("(Standard)", mStdFont, Brushes.Black, New RectangleF(width - 180, yPos, 180, mStdFont.GetHeight(e.Graphics)))
        Else
            e.Graphics.DrawString(mOrder.FromLocation.Name, mStdFont, Brushes.Black, New RectangleF(width - 180, yPos, 180, mStdFont.GetHeight(e.Graphics)))
        End If
        yPos += mStdFont.GetHeight(e.Graphics)

        e.Graphics.DrawString("Til lager:", mStdFont, Brushes.Black, width - 250, yPos)
        If (mOrder.ToLocation.ID = 0) Then
            e.Graphics.DrawString("(Standard)", mStdFont, Brushes.Black, New RectangleF(width - 180, yPos, 180, mStdFont.GetHeight(e.Graphics)))
        Else
            e.Graphics.DrawString(mOrder.ToLocation.Name, mStdFont, Brushes.Black, New RectangleF(width - 180, yPos, 180, mStdFont.GetHeight(e.Graphics)))
        End If
        yPos += mStdFont.GetHeight(e.Graphics)

        yPos += 5
        ' With a logo drawn from 10 to 90, the table is pushed down to at least 95 so it clears
        ' the image.
        If (Not mSetup.Logo Is Nothing) AndAlso (yPos < 95) Then
            yPos = 95
        End If

        e.Graphics.FillRectangle(Brushes.Beige, 0, yPos, width, mStdFont.GetHeight(e.Graphics))
        ' The article-number column starts at the heading's width and widens to the longest
        ' article number expected on this page.
        maxDescrWidth = e.Graphics.MeasureString("Varenr", mStdFont).Width
        ' Estimates how many rows fit between the heading and the footer, using the line height
        ' plus 10 per row; it is clamped to the lines remaining. For example, footerPos 1000, yPos
        ' 120 and height 18 give (1000-120-18-5)/28 = 30.6, so 30 rows. The estimate only limits
        ' the width measurement below.
        noOfLines = CInt(Decimal.Floor(CDec((footerPos - yPos - mStdFont.GetHeight(e.Graphics) - 5) / (mStdFont.GetHeight(e.Graphics) + 10))))
        If (mCurrentLine + noOfLines > mOrder.OrderLines.Count) Then
            noOfLines = mOrder.OrderLines.Count - mCurrentLine
        End If

        For x1 As Integer = mCurrentLine To mCurrentLine + noOfLines - 1
            width1 = e.Graphics.MeasureString(mOrder.OrderLines(x1).ArticleNo, mStdFont).Width
            If width1 > maxDescrWidth Then
                maxDescrWidth = width1
            End If
        Next

        e.Graphics.DrawString("Varenr", mStdFont, Brushes.Black, 0, yPos)
        e.Graphics.DrawString("Beskrivelse", mStdFont, Brushes.Black, maxDescrWidth + 10, yPos)
        ' The quantity column is the last 80 units and is right-aligned through PrintHelper.Right.
        e.Graphics.DrawString("Antall", mStdFont, Brushes.Black, New Rectangle(width - 80, yPos, 80, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)


        yPos += mStdFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, 0, yPos, width, yPos)
        yPos += 5

        ' Each order line takes two passes through this loop: state 0 draws the main row and state
        ' 1 draws its serial values, so printing can stop and resume between them.
        While mCurrentLine < mOrder.OrderLines.Count

            Select Case mCurrentPos
                Case 0
                    ' Main rows are checked against the footer's top, while the serial rows below
                    ' are checked against the page bottom.
                    If (yPos + mStdFont.GetHeight(e.Graphics) > footerPos) Then
                        e.HasMorePages = True
                        Return
                    End If

                    e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).ArticleNo, mStdFont, Brushes.Black, 0, yPos)
                    ' The description is clipped to the space between the article column and the
                    ' quantity column.
                    e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Description, mStdFont, Brushes.Black, New RectangleF(maxDescrWidth + 10, yPos, width - 80 - maxDescrWidth, mStdFont.GetHeight(e.Graphics)))
                    e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).Count, mStdFont, Brushes.Black, New RectangleF(width - 80, yPos, 80, mStdFont.GetHeight(e.Graphics)), PrintHelper.Right)
                    yPos += mStdFont.GetHeight(e.Graphics)
                Case 1
                    If (mCurrentSubLine < mOrder.OrderLines(mCurrentLine).SerialNumbers.Count) Then
                        If (yPos + mStdFont.GetHeight(e.Graphics)) > e.PageBounds.Bottom Then
                            e.HasMorePages = True
                            Return
                        End If


                        qtyXPos = 0
                        ' The widest serial value is measured from mCurrentSubLine onward.
                        ' maxlvWidth starts at zero on each page and only grows within it.
                        For x2 As Integer = mCurrentSubLine To mOrder.OrderLines(mCurrentLine).SerialNumbers.Count - 1
                            width2 = e.Graphics.MeasureString(mOrder.OrderLines(mCurrentLine).SerialNumbers(x2).lv, mStdFont).Width
                            If width2 > maxlvWidth Then
                                maxlvWidth = width2
                            End If
                        Next

                        ' Counts how many serial values fit in one grid row. For example, width
                        ' 800, maxDescrWidth 70 and maxlvWidth 90 give 650/100 = 6.5, so 6 per
                        ' row.
                        noOfLVPerLine = CInt(Decimal.Floor(CDec((width - 80 - maxDescrWidth) / (maxlvWidth + 10))))

                        While mCurrentSubLine < mOrder.OrderLines(mCurrentLine).SerialNumbers.Count

                            ' Grid columns begin after the article column and are spaced
                            ' maxlvWidth apart.
                            e.Graphics.DrawString(mOrder.OrderLines(mCurrentLine).SerialNumbers(mCurrentSubLine).lv, mStdFont, Brushes.Black, maxDescrWidth + 10 + qtyXPos * maxlvWidth, yPos)
                            qtyXPos += 1

                            ' When a grid row fills, drawing moves to the next line and checks the
                            ' page bottom before continuing.
                            If (qtyXPos = noOfLVPerLine) Then
                                qtyXPos = 0
                                yPos += mStdFont.GetHeight(e.Graphics)
                                If (yPos + mStdFont.GetHeight(e.Graphics) > e.PageBounds.Bottom) Then
                                    e.HasMorePages = True
                                    Return
                                End If
                            End If
                            mCurrentSubLine += 1
                        End While

                        ' A partly filled last grid row still needs a line advance before the next
                        ' order line.
                        If (qtyXPos > 0) Then
                            yPos += mStdFont.GetHeight(e.Graphics)
                            If (yPos + mStdFont.GetHeight(e.Graphics) > e.PageBounds.Bottom) Then
                                e.HasMorePages = True
                                Return
                            End If
                        End If

                    End If
            End Select

            ' Moving from state 1 back to 0 advances to the next order line. The sub-index is
            ' cleared so that line's serials start from its first value.
            mCurrentPos += 1
            mCurrentSubLine = 0

            If (mCurrentPos >= 2) Then
                mCurrentPos = 0
                mCurrentLine += 1
                Continue While
            End If


        End While
    End Sub
End Class
