''' <summary>
''' Prints a one-page slip for a cancellation or deletion log entry, ending with signature lines for
''' the employee and a witness. The constructor turns logItem.Info into paired left and right texts:
''' canceled orders are split into CRLF rows and then tabs, with fields 2 and 1 on the left and the
''' last field on the right; a deleted order cuts each row at its last tab; other log types add no
''' rows. OnPrintPage draws the logo 80 high, or 260 wide when it would exceed 280 (400x100 gives
''' 260x65), then the Setup header and the rows.
''' </summary>
Public Class TelreTorDocument
    Inherits Printing.PrintDocument
    Dim mSetup As Setup
    Dim mLogItem As Log.LogItem
    Dim mLeft As New List(Of String)
    Dim mRight As New List(Of String)
    Dim mHeading As String
    Public Sub New(logItem As Log.LogItem, setup As Setup)
        mLogItem = logItem
        mSetup = setup
        Dim tEnumTypeConverter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(LogTypeEnum))
        mHeading = tEnumTypeConverter.ConvertToString(logItem.LogType)
        Select Case logItem.LogType
            Case LogTypeEnum.OrderCanceled
                Dim tData = Split(logItem.Info, vbCrLf)
                For Each tRow In tData
                    If Not String.IsNullOrEmpty(tRow) Then
                        Dim tParts() As String = Split(tRow, vbTab)
                        mLeft.Add(tParts(2) & " " & tParts(1))
                        mRight.Add(tParts(tParts.Length - 1))
                    End If
                Next
            Case LogTypeEnum.OrderLineDeleted
                Dim tParts() As String = Split(mLogItem.Info, vbTab)
                mLeft.Add(tParts(2) & " " & tParts(1))
                mRight.Add(tParts(tParts.Length - 1))
            Case LogTypeEnum.OrderDeleted
                Dim tData = Split(logItem.Info, vbCrLf)
                For Each tRow In tData
                    If Not String.IsNullOrEmpty(tRow) Then
                        Dim tVatPosition = tRow.LastIndexOf(vbTab)
                        If tVatPosition = -1 Then
                            mLeft.Add(tRow)
                            mRight.Add(String.Empty)
                        ElseIf tVatPosition > 0 Then
                            mLeft.Add(tRow.Substring(0, tVatPosition - 1))
                            mRight.Add(tRow.Substring(tVatPosition))
                        Else
                            mLeft.Add(tRow)
                            mRight.Add(String.Empty)
                        End If
                    End If
                Next
        End Select
    End Sub
    Protected Overrides Sub OnBeginPrint(e As System.Drawing.Printing.PrintEventArgs)
        MyBase.OnBeginPrint(e)
    End Sub
    Protected Overrides Sub OnPrintPage(e As System.Drawing.Printing.PrintPageEventArgs)
        If mSetup Is Nothing Then
            mSetup = New Setup
        End If
        Dim tLogo = mSetup.Logo
        Dim oFormatHeader As New StringFormat
        oFormatHeader.Alignment = StringAlignment.Center
        oFormatHeader.FormatFlags = StringFormatFlags.NoWrap

        Dim oFormatRightAlign As New StringFormat
        oFormatRightAlign.Alignment = StringAlignment.Far
        oFormatRightAlign.FormatFlags = 0

        Dim oFormatReplaceWithElipsis As New StringFormat
        oFormatReplaceWithElipsis = New StringFormat()
        oFormatReplaceWithElipsis.Trimming = StringTrimming.EllipsisCharacter

        Dim oFont As New Font("Arial", 10)
        Dim tY = 50
        Dim tLeft = 50
        Dim tRight As Integer = CInt(e.PageSettings.PrintableArea.Width - 50)
        Dim tBottom = e.PageSettings.PrintableArea.Height
        Dim tLogoMaxHeight = 80
        If Not tLogo Is Nothing Then
            Dim tLogoWidth As Integer = CInt(tLogoMaxHeight * tLogo.Width / tLogo.Height)
            If tLogoWidth > 280 Then
                tLogoWidth = 260
                tLogoMaxHeight = CInt(tLogoWidth * tLogo.Height / tLogo.Width)
            End If
            Dim tLogoStartX As Integer = CInt((tRight - tLeft) / 2 - (tLogoWidth / 2) + tLeft)
            e.Graphics.DrawImage(tLogo, New RectangleF(tLogoStartX, tY, tLogoWidth, tLogoMaxHeight))
            tY = tY + tLogoMaxHeight
        End If

        e.Graphics.DrawString(mSetup.Name, oFont, Brushes.Black, New RectangleF(tLeft, tY, tRight - tLeft, oFont.GetHeight(e.Graphics)), oFormatHeader)
        tY = tY + oFont.GetHeight(e.Graphics)
        e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, oFont, Brushes.Black, New RectangleF(tLeft, tY, tRight - tLeft, oFont.GetHeight(e.Graphics)), oFormatHeader)
        tY = tY + oFont.GetHeight(e.Graphics)
        e.Graphics.DrawString("Tlf: " & mSetup.Telephone & " Fax: " & mSetup.Telefax, oFont, Brushes.Black, New RectangleF(tLeft, tY, tRight - tLeft, oFont.GetHeight(e.Graphics)), oFormatHeader)
        tY = tY + oFont.GetHeight(e.Graphics)
        e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, oFont, Brushes.Black, New RectangleF(tLeft, tY, tRight - tLeft, oFont.GetHeight(e.Graphics)), oFormatHeader)
        tY = tY + oFont.GetHeight(e.Graphics)
        e.Graphics.DrawLine(Pens.Black, tLeft, tY, tRight, tY)
        tY = tY + 1
        e.Graphics.DrawString("Dato: " & mLogItem.DateTime.ToString("dd.MM.yy kl. HH.mm"), oFont, Brushes.Black, tLeft, tY)
        tY = tY + oFont.GetHeight(e.Graphics)
        e.Graphics.DrawString("Selger: " & mLogItem.EmployeeName, oFont, Brushes.Black, tLeft, tY)
        tY = tY + oFont.GetHeight(e.Graphics)
        e.Graphics.DrawString("Beløp: " & mLogItem.Amount.ToString("n"), oFont, Brushes.Black, tLeft, tY)
        tY = tY + (oFont.GetHeight(e.Graphics) + 10)
        e.Graphics.DrawString(mHeading, New Font("Arial", 15), Brushes.Black, New RectangleF(tLeft, tY, tRight - tLeft, (New Font("Arial", 15)).Height), oFormatHeader)
        tY = tY + ((New Font("Arial", 15)).GetHeight(e.Graphics) + 10)
        e.Graphics.DrawLine(Pens.Black, tLeft, tY, tRight, tY)
        tY = tY + 5

        For i = 0 To mLeft.Count - 1
            If String.IsNullOrEmpty(mRight(i)) Then
                e.Graphics.DrawString(mLeft(i), oFont, Brushes.Black, tLeft, tY)
            Else
                Dim tWidth = e.Graphics.MeasureString(mRight(i), oFont).Width
                e.Graphics.DrawString(mLeft(i), oFont, Brushes.Black, New RectangleF(tLeft, tY, tRight - tLeft - tWidth, oFont.GetHeight(e.Graphics)), oFormatReplaceWithElipsis)
                e.Graphics.DrawString(mRight(i), oFont, Brushes.Black, New RectangleF(tRight - tWidth, tY, tWidth, oFont.GetHeight(e.Graphics)), oFormatRightAlign)
            End If
            tY = tY + oFont.GetHeight(e.Graphics)
        Next
        tY = tY + 70
        e.Graphics.DrawLine(Pens.Black, tLeft, tY, tLeft + 70, tY)
        tY = tY + 1
        e.Graphics.DrawString(mLogItem.EmployeeName, oFont, Brushes.Black, tLeft, tY)
        tY = tY + 60
        e.Graphics.DrawLine(Pens.Black, tLeft, tY, tLeft + 70, tY)
        tY = tY + 1
        e.Graphics.DrawString("Vitne", oFont, Brushes.Black, tLeft, tY)

        MyBase.OnPrintPage(e)
    End Sub
End Class
