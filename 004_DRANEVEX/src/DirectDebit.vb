' Builds a fixed-width direct-debit batch file from orders and saves it in the accounting journal
' folder. WriteFile first merges the orders of direct-debit customers into one Invoice per invoice
' number, adding up their amounts. It then writes two opening lines, two lines per invoice and two
' closing lines, using the counts and cent total gathered in the invoice loop. It returns Ok with
' the file path, or Ignore when no order qualifies.
Imports PELLANOR

Public Class DirectDebit
    Private Class Invoice
        Public Property InvoiceNo As Integer
        Public Property DueDate As Date
        Public Property Amount As Decimal
        Public Property KidCode As String
        Public Property CustomerName As String
        Public Property InfoLines As List(Of String)
        ''' <summary>
        ''' Reads DueDate.Value, so every order from a direct-debit customer must have a due date or
        ''' this constructor throws.
        ''' </summary>
        Public Sub New(o As Order)
            Me.InvoiceNo = o.InvoiceNo
            Me.DueDate = o.DueDate.Value
            Me.Amount = o.Amount
            Me.KidCode = o.KidCode
            Me.CustomerName = o.GetCustomer.Name
        End Sub
    End Class

    Public Shared Function WriteFile(OrdersToSend As SmartList(Of Order), setup As Setup) As FunctionResult

        If OrdersToSend.Count > 0 Then
            ' Keyed on invoice number so that orders of 100.00 and 50.50 on invoice 1234 become
            ' one Invoice of 150.50; the name, due date and KID come from the first order seen.
            Dim invoices As New Dictionary(Of Integer, Invoice)
            For Each o As Order In OrdersToSend
                If o.GetCustomer.DirectDebit > 0 Then
                    Dim i As Invoice
                    If invoices.TryGetValue(o.InvoiceNo, i) Then
                        i.Amount += o.Amount
                    Else
                        invoices.Add(o.InvoiceNo, New Invoice(o))
                    End If
                End If
            Next


            If invoices.Count > 0 Then
                Dim sp As New SetupPrinting
                Dim ebsDebtorUnitId = sp.DirectDebitCustomerUnitId
                Dim orderno = 0
                Dim todaysSum As Long = 0
                Dim lines As New List(Of String)
                ' Numbers are zero-padded to their width and then cut with Substring, so a longer
                ' value keeps only its leading digits.
                lines.Add(String.Format("NY000010{0}{1}00008080{2}", ebsDebtorUnitId.ToString("00000000").Substring(0, 8), invoices.Values.Min(Function(i) i.InvoiceNo).ToString("0000000").Substring(0, 7), New String("0"c, 49)))

                lines.Add(String.Format("NY210020{0}{1}{2}{3}", New String("0"c, 9), invoices.Values.Min(Function(i) i.InvoiceNo).ToString("0000000").Substring(0, 7), UBL.GetOnlyDigits(setup.BankAccount).PadLeft(11, "0"c).Substring(0, 11), New String("0"c, 45)))
                Dim recs As Integer = 0

                For Each i As Invoice In invoices.Values
                    ' Converts to whole cents, rounding halves away from zero: 123.455 gives
                    ' 12346, written as a 17-digit field.
                    Dim centAmount As Long = Math.Round(i.Amount * 100, MidpointRounding.AwayFromZero)
                    todaysSum += centAmount

                    orderno += 1


                    ' The KID is right-aligned in 25 spaces and is not cut; on the next line the
                    ' customer name is padded or cut to exactly 10 characters.
                    lines.Add(String.Format("NY212130{0}{1}00000000000{2}{3}000000", orderno.ToString("0000000"), i.DueDate.ToString("ddMMyy"), centAmount.ToString("00000000000000000"), i.KidCode.PadLeft(25)))
                    lines.Add(String.Format("NY212131{0}{1}{2}{3}00000", orderno.ToString("0000000"), i.CustomerName.PadRight(10).Substring(0, 10), New String(" "c, 25), New String(" "c, 25)))

                    recs += 2

                Next
                ' orderno now equals the invoice count. recs + 2 counts the invoice lines plus
                ' this line and the second opening line, and recs + 4 counts every line in the
                ' file, so 3 invoices give 8 and 10.
                lines.Add(String.Format("NY210088{0}{1}{2}{3}{4}{5}", orderno.ToString("00000000"), (recs + 2).ToString("00000000"), todaysSum.ToString("00000000000000000"), invoices.Values.Min(Function(i) i.DueDate).ToString("ddMMyy"), invoices.Values.Max(Function(i) i.DueDate).ToString("ddMMyy"), New String("0"c, 27)))
                lines.Add(String.Format("NY000089{0}{1}{2}{3}{4}", orderno.ToString("00000000"), (recs + 2 + 2).ToString("00000000"), todaysSum.ToString("00000000000000000"), invoices.Values.Min(Function(i) i.DueDate).ToString("ddMMyy"), New String("0"c, 33)))

                Dim filename As String = IO.Path.Combine(setup.DefaultAccountingjournalPath, "DirectDebit_" & Now.ToString("yyyyMMdd_HHmmss") & ".DAT")
                IO.File.WriteAllLines(filename, lines, System.Text.Encoding.GetEncoding("ISO-8859-1"))
                Return New FunctionResult(Result.Ok, $"Fil med avtalegiro trekk er generert: {filename}{vbCrLf}{vbCrLf}Husk å laste fila opp i nettbanken.")
            End If
        End If
        Return New FunctionResult(Result.Ignore, String.Empty)
    End Function

End Class
