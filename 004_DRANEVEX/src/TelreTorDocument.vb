' Prints one log entry as a single-page report. The constructor turns the entry's tab- and
' line-separated Info text into paired left and right strings, plus a heading. OnPrintPage draws
' those rows below the shop header and above two signature lines. The constructor must run first,
' because the rows and heading are filled only there. OnPrintPage reads them and the setup fields
' in one top-down pass, moving a single vertical cursor down after each element it draws.
Imports System.Drawing
Imports System.Drawing.Printing

Public Class TelreTorDocument
    Inherits Printing.PrintDocument

    Private mSetup As Setup
    Private mLogItem As Log.LogItem
    ''' <summary>
    ''' mLeft and mRight are parallel lists: index i of each forms one printed row, so every Add to
    ''' one must be matched by an Add to the other.
    ''' </summary>
    Private mLeft As New System.Collections.Generic.List(Of String)
    Private mRight As New System.Collections.Generic.List(Of String)
    Private mHeading As String

    Public Sub New(ByVal logItem As Log.LogItem, ByVal setup As Setup)

        mLogItem = logItem
        mSetup = setup
        Dim converter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(LogTypeEnum))
        ' The heading is whatever the enum's TypeConverter produces for the log type, so a
        ' converter attached to LogTypeEnum decides the printed title.
        mHeading = converter.ConvertToString(logItem.LogType)

        Select Case logItem.LogType
            Case LogTypeEnum.OrderCanceled
                ' Each non-empty line must hold at least three tab-separated fields. For fields a,
                ' b, c and d the row becomes "c b" on the left and "d" on the right.
                Dim lines() As String = Split(logItem.Info, vbCrLf)
                For Each line As String In lines
                    If Not String.IsNullOrEmpty(line) Then
                        Dim tokens() As String = Split(line, vbTab)
                        mLeft.Add(tokens(2) & " " & tokens(1))
                        mRight.Add(tokens(tokens.Length - 1))
                    End If
                Next
            Case LogTypeEnum.OrderLineDeleted
                ' A deleted line is a single record, so Info is split only on tabs and yields
                ' exactly one row, with the same field rules as a cancelled order.
                Dim tokens() As String = Split(mLogItem.Info, vbTab)
                mLeft.Add(tokens(2) & " " & tokens(1))
                mRight.Add(tokens(tokens.Length - 1))
            Case LogTypeEnum.OrderDeleted
                Dim lines() As String = Split(logItem.Info, vbCrLf)
                For Each line As String In lines
                    If Not String.IsNullOrEmpty(line) Then
                        ' Only the last tab separates the text from its value. A line with no tab,
                        ' or whose last tab is at position 0, is printed whole on the left with an
                        ' empty right side.
                        Dim index As Integer = line.LastIndexOf(vbTab)
                        If index = -1 Then
                            mLeft.Add(line)
                            mRight.Add(String.Empty)
                        Else
                            If index > 0 Then
                                mLeft.Add(line.Substring(0, index - 1))
                                mRight.Add(line.Substring(index))
                            Else
                                mLeft.Add(line)
                                mRight.Add(String.Empty)
                            End If
                        End If
                    End If
                Next
        End Select

    End Sub

    Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
        MyBase.OnBeginPrint(e)
    End Sub

    Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        ' Falls back to a newly constructed Setup when none was passed, so the header fields below
        ' can be read without null checks.
        If mSetup Is Nothing Then
            mSetup = New Setup()
        End If

        Dim logo As Image = mSetup.Logo

        Dim format As StringFormat = New StringFormat
        format.Alignment = StringAlignment.Center
        format.FormatFlags = StringFormatFlags.NoWrap

        ' rhs right-aligns the value column, and flags trims the description with an ellipsis when
        ' it would run into that column.
        Dim rhs As StringFormat = New StringFormat
        rhs.Alignment = StringAlignment.Far
        rhs.FormatFlags = Nothing

        Dim flags As StringFormat = New StringFormat
        flags = New StringFormat
        flags.Trimming = StringTrimming.EllipsisCharacter

        Dim font As New Font("Arial", 10)

        Dim left As Integer = 50
        Dim top As Integer = 50

        ' PrintableArea is measured in hundredths of an inch, so the 50-unit margins are half an
        ' inch.
        Dim right As Integer = CInt(e.PageSettings.PrintableArea.Width - 50)
        Dim bottom As Single = e.PageSettings.PrintableArea.Height - 50

        Dim logoheight As Integer = 80
        If Not logo Is Nothing Then

            ' The logo is scaled to 80 units high, keeping its aspect ratio. If that makes it
            ' wider than 280, it is set to 260 wide and the height is recomputed. An 800x100 logo
            ' gives 640 wide, so it becomes 260 by 32, since CInt rounds 32.5 to even.
            Dim logowidth As Integer = CInt(logoheight * logo.Width / logo.Height)

            If logowidth > 280 Then
                logowidth = 260
                logoheight = CInt(logowidth * logo.Height / logo.Width)
            End If

            ' Centres the logo between the margins. With left 50, right 777 and width 260, x =
            ' 363.5 - 130 + 50 = 283.5, which CInt rounds to 284.
            Dim x As Integer = CInt(((right - left) / 2) - (logowidth / 2) + left)
            e.Graphics.DrawImage(logo, New RectangleF(x, top, logowidth, logoheight))
            top += logoheight

        End If

        Dim rect As New RectangleF(left, top, right - left, font.GetHeight(e.Graphics))
        e.Graphics.DrawString(mSetup.Name, font, Brushes.Black, rect, format)
        ' top is rounded to an integer after every line, so the fraction of each font height is
        ' rounded away each time instead of adding up.
        top = CInt(top + font.GetHeight(e.Graphics))

        rect = New RectangleF(left, top, right - left, font.GetHeight(e.Graphics))
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, font, Brushes.Black, rect, format)
        top = CInt(top + font.GetHeight(e.Graphics))

        rect = New RectangleF(left, top, right - left, font.GetHeight(e.Graphics))
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, font, Brushes.Black, rect, format)
        top = CInt(top + font.GetHeight(e.Graphics))

        rect = New RectangleF(left, top, right - left, font.GetHeight(e.Graphics))
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, font, Brushes.Black, rect, format)
        top = CInt(top + font.GetHeight(e.Graphics))
        e.Graphics.DrawLine(Pens.Black, left, top, right, top)
        top += 1

        e.Graphics.DrawString("Dato: " & mLogItem.DateTime.ToString("dd.MM.yy kl. HH.mm"), font, Brushes.Black, left, top)
        top = CInt(top + font.GetHeight(e.Graphics))
        e.Graphics.DrawString("Selger: " & mLogItem.EmployeeName, font, Brushes.Black, left, top)
        top = CInt(top + font.GetHeight(e.Graphics))
        e.Graphics.DrawString("Beløp: " & mLogItem.Amount.ToString("n"), font, Brushes.Black, left, top)
        top = CInt(top + (font.GetHeight(e.Graphics) + 10))

        Dim font1 As New Font("Arial", 15)
        ' The heading uses a larger font in a centred box, with 10 extra units of space after it.
        e.Graphics.DrawString(mHeading, font1, Brushes.Black, New RectangleF(left, top, right - left, font1.Height), format)
        top = CInt(top + (font1.GetHeight(e.Graphics) + 10))
        e.Graphics.DrawLine(Pens.Black, left, top, right, top)
        top += 5

        For i As Integer = 0 To mLeft.Count - 1

            ' With a right value, its measured width is reserved at the right margin and the left
            ' text gets the remaining width, trimmed with an ellipsis. Without one, the left text
            ' is drawn from the margin with no width limit.
            If String.IsNullOrEmpty(mRight(i)) Then
                e.Graphics.DrawString(mLeft(i), font, Brushes.Black, left, top)
            Else
                Dim width As Single = e.Graphics.MeasureString(mRight(i), font).Width
                e.Graphics.DrawString(mLeft(i), font, Brushes.Black, New RectangleF(left, top, (right - left) - width, font.GetHeight(e.Graphics)), flags)
                e.Graphics.DrawString(mRight(i), font, Brushes.Black, New RectangleF(right - width, top, width, font.GetHeight(e.Graphics)), rhs)
            End If
            top = CInt(top + font.GetHeight(e.Graphics))
        Next

        top += 70

        e.Graphics.DrawLine(Pens.Black, left, top, left + 70, top)
        top += 1
        e.Graphics.DrawString(mLogItem.EmployeeName, font, Brushes.Black, left, top)

        top += 60
        e.Graphics.DrawLine(Pens.Black, left, top, left + 70, top)
        top += 1
        e.Graphics.DrawString("Vitne", font, Brushes.Black, left, top)

        ' The base call raises the PrintPage event after this drawing, so any handler draws on top
        ' of it. HasMorePages is never set, so the report is one page.
        MyBase.OnPrintPage(e)

    End Sub


End Class
