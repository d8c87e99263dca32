' Writes a batch of orders to one semicolon-separated CSV file and returns that file's path. A
' header row comes first. Each order then adds one free-text row per non-blank line of its Info
' text, one row per order line, and one fee row when it carries an invoice fee. Every row repeats
' the same 21 order-level columns, followed by 7 line-level columns, in header order. VAT codes
' are resolved through PostingGroup.GetClosestVat against one Vat list shared by the whole batch,
' with fixed codes used when no external code is found.
Imports PELLANOR

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Only the path and base name of filename are used here, to place the output file.
    ''' </summary>
    Private Shared Function SendInvoicesToTripletex(filename As String, orders As SmartList(Of Order)) As String
        ' ChangeExtension swaps any existing extension, so "export.txt" and "export" both become
        ' "export.csv".
        Dim csvName As String = IO.Path.ChangeExtension(filename, ".csv")
        ' The False argument overwrites an existing file rather than appending to it, and text is
        ' written in code page 1252.
        Dim sw As New IO.StreamWriter(csvName, False, System.Text.Encoding.GetEncoding(1252))
        ' These settings give a dot decimal separator and no grouping, so 1234.5 never becomes "1
        ' 234,5". NumberDecimalDigits only affects the "n" format used for the fee amount.
        Dim nfi As New System.Globalization.NumberFormatInfo()
        nfi.NumberDecimalDigits = 2
        nfi.NumberDecimalSeparator = "."
        nfi.NumberGroupSeparator = String.Empty
        nfi.NegativeSign = "-"

        ' This is created lazily by the first order that has a fee and then reused for the rest of
        ' the batch.
        Dim setup As SetupPrinting = Nothing

        'write header
        Dim Fields As New List(Of String)
        ' Columns 1 to 21 describe the order and columns 22 to 28 describe the line; every data
        ' row below must add values in exactly this order.
        Fields.Add("INVOICE NO")
        Fields.Add("INVOICE DATE")
        Fields.Add("DUE DATE")
        Fields.Add("KID")
        Fields.Add("ORDER NO")
        Fields.Add("ORDER DATE")
        Fields.Add("REFERENCE NO")
        Fields.Add("CUSTOMER NO")
        Fields.Add("CUSTOMER NAME")
        Fields.Add("POSTAL ADDR - LINE 1")
        Fields.Add("POSTAL ADDR - LINE 2")
        Fields.Add("POSTAL ADDR - POSTAL NO")
        Fields.Add("POSTAL ADDR - CITY")
        Fields.Add("ATTN - FIRST NAME")
        Fields.Add("ATTN - LAST NAME")
        Fields.Add("CUSTOMER EMAIL")
        Fields.Add("DEPARTMENT NO")
        Fields.Add("DEPARTMENT NAME")
        Fields.Add("PROJECT NO")
        Fields.Add("PROJECT NAME")
        Fields.Add("DELIVERY DATE")
        Fields.Add("ORDER LINE - PROD NO")
        Fields.Add("ORDER LINE - PROD NAME")
        Fields.Add("ORDER LINE - DESCRIPTION")
        Fields.Add("ORDER LINE - UNIT PRICE")
        Fields.Add("ORDER LINE - COUNT")
        Fields.Add("ORDER LINE - DISCOUNT")
        Fields.Add("ORDER LINE - VAT CODE")
        sw.WriteLine(DRANEVEX.ElectronicVouchers.MakeCsv(Fields, ";"c))

        ' This one list is built once and passed to every GetClosestVat lookup, for both order
        ' lines and fees.
        Dim accountSettings As New SmartList(Of Vat)(True)

        For Each o In orders
            Dim FirstName As String = String.Empty
            Dim Surname As String = String.Empty
            ' The reference is split at its last space, so "A B C" gives first name "A B" and
            ' surname "C". Text without a space goes wholly into the first name, and a null
            ' reference leaves both empty.
            If o.YourRef IsNot Nothing Then
                Dim i As Integer = o.YourRef.LastIndexOf(" "c)
                If i < 0 Then
                    FirstName = o.YourRef
                Else
                    FirstName = o.YourRef.Substring(0, i)
                    Surname = o.YourRef.Substring(i + 1)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(o.Info) Then
                ' Both CRLF and bare LF count as line breaks. Blank pieces are skipped, so an Info
                ' of "x" & vbCrLf & vbCrLf & "y" yields just two rows.
                For Each infoSplit As String In o.Info.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                    If String.IsNullOrWhiteSpace(infoSplit) Then Continue For

                    Fields = New List(Of String)
                    Fields.Add(o.InvoiceNo)
                    ' The invoice date falls back to the order date, and the due date below falls
                    ' back to the invoice date and then to the order date. The "s" format writes
                    ' yyyy-MM-ddTHH:mm:ss.
                    Fields.Add(If(o.InvoiceDate, o.OrderDate).ToString("s"))
                    Fields.Add(If(o.DueDate, If(o.InvoiceDate, o.OrderDate)).ToString("s"))
                    Fields.Add(o.KidCode)
                    Fields.Add(o.ID)
                    Fields.Add(o.OrderDate.ToString("s"))
                    Fields.Add(o.Reference)
                    Fields.Add(o.Customer.CustomerNo)
                    Fields.Add(o.Customer.Name)
                    Fields.Add(o.Customer.MailingAddress)
                    Fields.Add(o.Customer.MailingAddress2)
                    Fields.Add(o.Customer.MailingZip)
                    Fields.Add(o.Customer.MailingCity)
                    Fields.Add(FirstName)
                    Fields.Add(Surname)
                    Fields.Add(o.Customer.InvoiceEmail)
                    ' A department or project number of 0 is written as an empty cell. Info and
                    ' fee rows take these from the order, while order-line rows take them from
                    ' each line.
                    Fields.Add(If(o.Department.DepartmentNo = 0, String.Empty, o.Department.DepartmentNo))
                    Fields.Add(o.Department.Name)
                    Fields.Add(If(o.Project.ProjectNo = 0, String.Empty, o.Project.ProjectNo))
                    Fields.Add(o.Project.Name)
                    Fields.Add(If(o.DeliveryDate, o.OrderDate).ToString("s"))
                    ' Free-text rows leave product number, product name and unit price empty, with
                    ' count 0, discount empty and VAT code 3.
                    Fields.Add(String.Empty)
                    Fields.Add(String.Empty)
                    Fields.Add(infoSplit)
                    Fields.Add(String.Empty)
                    Fields.Add(0)
                    Fields.Add(String.Empty)
                    Fields.Add(3)
                    sw.WriteLine(DRANEVEX.ElectronicVouchers.MakeCsv(Fields, ";"c))
                Next
            End If

            For Each ol As OrderLine In o.OrderLines
                Fields = New List(Of String)
                Fields.Add(o.InvoiceNo)
                Fields.Add(If(o.InvoiceDate, o.OrderDate).ToString("s"))
                Fields.Add(If(o.DueDate, If(o.InvoiceDate, o.OrderDate)).ToString("s"))
                Fields.Add(o.KidCode)
                Fields.Add(o.ID)
                Fields.Add(o.OrderDate.ToString("s"))
                Fields.Add(o.Reference)
                Fields.Add(o.GetCustomer.CustomerNo)
                Fields.Add(o.GetCustomer.Name)
                Fields.Add(o.GetCustomer.MailingAddress)
                Fields.Add(o.GetCustomer.MailingAddress2)
                Fields.Add(o.GetCustomer.MailingZip)
                Fields.Add(o.GetCustomer.MailingCity)
                Fields.Add(FirstName)
                Fields.Add(Surname)
                Fields.Add(o.GetCustomer.InvoiceEmail)
                Fields.Add(If(ol.Department.DepartmentNo = 0, String.Empty, ol.Department.DepartmentNo))
                Fields.Add(ol.Department.Name)
                Fields.Add(If(ol.Project.ProjectNo = 0, String.Empty, ol.Project.ProjectNo))
                Fields.Add(ol.Project.Name)
                Fields.Add(If(o.DeliveryDate, o.OrderDate).ToString("s"))
                Fields.Add(ol.ArticleNo)
                Fields.Add(ol.Article.Name)
                ' Newlines in line info are flattened so the text stays in one cell. If Info is
                ' null, the ?. operator skips both Replace calls.
                Fields.Add(ol.Info?.Replace(vbCrLf, ", ").Replace(vbLf, ","))
                ' At a discount of 100 the divisor 1 - Discount/100 would be zero, so the stored
                ' NetPrice is written instead.
                If ol.Discount <> 100 Then
                    ' The pre-discount unit price excluding VAT is recovered from the gross line
                    ' amount. For Amount 225, VAT 25, Discount 10 and Count 2: 225/1.25 = 180,
                    ' 180/0.9 = 200, 200/2 = 100, written as "100.0000".
                    Fields.Add((ol.Amount / (1 + (ol.VatPercentage / 100)) / (1 - (ol.Discount / 100)) / ol.Count).ToString("f4", nfi))
                Else
                    Fields.Add(ol.NetPrice.ToString(nfi))
                End If
                Fields.Add(ol.Count.ToString(nfi))
                Fields.Add(ol.Discount.ToString(nfi))

                ' Zero-VAT lines use the article posting group's FreeVatCode, or "5" when that is
                ' blank.
                If ol.VatPercentage = 0 Then
                    If String.IsNullOrWhiteSpace(ol.Article.PostingGroup.FreeVatCode) Then
                        Fields.Add("5")
                    Else
                        Fields.Add(ol.Article.PostingGroup.FreeVatCode)
                    End If
                Else
                    Dim closestVat As Vat = PostingGroup.GetClosestVat(accountSettings, ol.VatPercentage)
                    ' When no Vat entry matches, or it has no external code, the code falls back
                    ' by percentage. Select Case takes the first matching range, so exactly 14
                    ' gives "33", 15 gives "31", and 5 or 25 give "3".
                    If closestVat Is Nothing OrElse String.IsNullOrWhiteSpace(closestVat.ExternalVatCode) Then
                        Select Case ol.VatPercentage
                            Case 6 To 14
                                Fields.Add("33")
                            Case 14 To 20
                                Fields.Add("31")
                            Case Else
                                Fields.Add("3")
                        End Select
                    Else
                        Fields.Add(closestVat.ExternalVatCode)
                    End If
                End If

                sw.WriteLine(DRANEVEX.ElectronicVouchers.MakeCsv(Fields, ";"c))
            Next

            ' Any non-zero fee, including a negative one, produces its own row after the order
            ' lines.
            If o.InvoiceFeeAmount <> 0 Then
                Fields = New List(Of String)
                Fields.Add(o.InvoiceNo)
                Fields.Add(If(o.InvoiceDate, o.OrderDate).ToString("s"))
                Fields.Add(If(o.DueDate, If(o.InvoiceDate, o.OrderDate)).ToString("s"))
                Fields.Add(o.KidCode)
                Fields.Add(o.ID)
                Fields.Add(o.OrderDate.ToString("s"))
                Fields.Add(o.Reference)
                Fields.Add(o.Customer.CustomerNo)
                Fields.Add(o.Customer.Name)
                Fields.Add(o.Customer.MailingAddress)
                Fields.Add(o.Customer.MailingAddress2)
                Fields.Add(o.Customer.MailingZip)
                Fields.Add(o.Customer.MailingCity)
                Fields.Add(FirstName)
                Fields.Add(Surname)
                Fields.Add(o.Customer.InvoiceEmail)
                Fields.Add(If(o.Department.DepartmentNo = 0, String.Empty, o.Department.DepartmentNo))
                Fields.Add(o.Department.Name)
                Fields.Add(If(o.Project.ProjectNo = 0, String.Empty, o.Project.ProjectNo))
                Fields.Add(o.Project.Name)
                Fields.Add(If(o.DeliveryDate, o.OrderDate).ToString("s"))

                If setup Is Nothing Then setup = New SetupPrinting
                ' A blank name is replaced on the shared setup object itself, so the default holds
                ' for every later order in the batch.
                If String.IsNullOrWhiteSpace(setup.InvoiceFeeName) Then setup.InvoiceFeeName = "Ekspedisjonsgebyr"
                ' Both product name and description carry the fee name. The amount uses "n" with
                ' two decimals, so 35 becomes "35.00", followed by count 1 and discount 0.
                Fields.Add("Altalio_gebyr")
                Fields.Add(setup.InvoiceFeeName)
                Fields.Add(setup.InvoiceFeeName)
                Fields.Add(o.InvoiceFeeAmount.ToString("n", nfi))
                Fields.Add(1)
                Fields.Add(0)
                ' This follows the order-line VAT rules, except that zero VAT always gives "5"
                ' without checking a posting group.
                If o.InvoiceFeeVat = 0 Then
                    Fields.Add("5")
                Else
                    Dim closestVat As Vat = PostingGroup.GetClosestVat(accountSettings, o.InvoiceFeeVat)
                    If closestVat Is Nothing OrElse String.IsNullOrWhiteSpace(closestVat.ExternalVatCode) Then
                        Select Case o.InvoiceFeeVat
                            Case 6 To 14
                                Fields.Add("33")
                            Case 14 To 20
                                Fields.Add("31")
                            Case Else
                                Fields.Add("3")
                        End Select
                    Else
                        Fields.Add(closestVat.ExternalVatCode)
                    End If
                End If
                sw.WriteLine(DRANEVEX.ElectronicVouchers.MakeCsv(Fields, ";"c))
            End If
        Next

        ' Closing flushes the buffered rows to disk before the path is handed back.
        sw.Close()

        ' The caller gets the .csv path, not the filename that was passed in.
        Return csvName
    End Function

End Class
