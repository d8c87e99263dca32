' Formats one log item as a receipt and prints it on an OPOS receipt printer. Print builds the
' whole text in a StringBuilder: a logo, the log type as a centered heading, and a block with
' time, employee and amount. It then adds detail lines from the item's Info text for the three
' order-related log types, and ends with two ruled lines above the employee's name and "Vitne".
' All widths come from the printer's line width, and the text goes out in one PrintNormal call.
Imports Microsoft.PointOfService
Imports System.Text
Public Class TelreTorOpos
    Public Shared Sub Print(ByVal p As PosPrinter, ByVal logItem As Log.LogItem)
        ' RecLineChars is the receipt station's characters per line, and every rule and
        ' right-aligned detail line is sized from it.
        Dim Length As Integer = p.RecLineChars
        Dim Printstr As New StringBuilder

        Printstr.Append(OposPrinter.PrintTopLogo)
        Printstr.AppendLine()

        Dim TypeConverter As ComponentModel.TypeConverter = ComponentModel.TypeDescriptor.GetConverter(GetType(LogTypeEnum))

        Printstr.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & TypeConverter.ConvertToString(logItem.LogType))
        Printstr.AppendLine()

        Printstr.AppendLine(OposPrinter.Reset & StrDup(Length, "-"))
        Printstr.AppendLine(logItem.DateTime.ToString("g"))
        Printstr.AppendLine("Selger: " & logItem.EmployeeName)
        Printstr.AppendLine("Beløp: " & logItem.Amount.ToString("n"))
        Printstr.AppendLine(StrDup(Length, "-"))

        Select Case logItem.LogType
            Case LogTypeEnum.OrderCanceled
                For Each orderLine As String In Split(logItem.Info, vbCrLf)
                    If Not String.IsNullOrEmpty(orderLine) Then
                        Dim ArrSplits() As String = Split(orderLine, vbTab)
                        ' Info is tab-separated here, and fields 2 and 1 form the left text, so
                        ' each line needs at least three fields.
                        Dim leftstr = ArrSplits(2) & " " & ArrSplits(1)
                        Dim rightstr = ArrSplits(ArrSplits.Length - 1)
                        ' The left text is padded or cut to Length minus the right text's width,
                        ' so with Length 42 and "125,00" on the right the left gets 36 characters,
                        ' giving exactly 42.
                        Printstr.AppendLine((leftstr.PadRight(Length - rightstr.Length).Substring(0, Length - rightstr.Length)) & rightstr)
                    End If
                Next
            Case LogTypeEnum.OrderLineDeleted
                Dim ArrSplits() As String = Split(logItem.Info, vbTab)
                Dim leftstr = ArrSplits(2) & " " & ArrSplits(1)
                Dim rightstr = ArrSplits(ArrSplits.Length - 1)
                Printstr.AppendLine((leftstr.PadRight(Length - rightstr.Length).Substring(0, Length - rightstr.Length)) & rightstr)
            Case LogTypeEnum.OrderDeleted
                For Each orderLine As String In Split(logItem.Info, vbCrLf)
                    If Not String.IsNullOrEmpty(orderLine) Then
                        Dim LastTabIndex As Integer = orderLine.LastIndexOf(vbTab)
                        Dim leftstr, rightstr As String
                        ' With no tab, the whole line goes on the left and nothing is
                        ' right-aligned.
                        If LastTabIndex = -1 Then
                            leftstr = orderLine
                            rightstr = String.Empty
                        ElseIf LastTabIndex > 0 Then
                            leftstr = orderLine.Substring(0, LastTabIndex - 1)
                            rightstr = orderLine.Substring(LastTabIndex)
                        Else
                            leftstr = orderLine
                            rightstr = String.Empty
                        End If
                        Printstr.AppendLine((leftstr.PadRight(Length - rightstr.Length).Substring(0, Length - rightstr.Length)) & rightstr)
                    End If
                Next
        End Select
        Printstr.AppendLine()
        Printstr.AppendLine()
        Printstr.AppendLine()
        ' The blank lines leave space above each rule before the employee and "Vitne" lines.
        Printstr.AppendLine(StrDup(Length, "-"))
        Printstr.AppendLine(logItem.EmployeeName)
        Printstr.AppendLine()
        Printstr.AppendLine()
        Printstr.AppendLine()
        Printstr.AppendLine(StrDup(Length, "-"))
        Printstr.AppendLine("Vitne")
        Printstr.Append(OposPrinter.FeedCut)
        ' The printer must already be open, claimed and enabled before this call.
        p.PrintNormal(PrinterStation.Receipt, Printstr.ToString)
    End Sub
End Class
