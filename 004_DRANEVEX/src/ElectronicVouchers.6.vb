' Writes a batch of orders as one semicolon-separated file, with a header row of 28 column names
' followed by one row per non-blank note line, one per order line and one per non-zero invoice
' fee. Every data row repeats the same invoice, customer, attention, department, project and
' delivery fields, so each row list must add exactly 28 values in header order. Dates use the
' sortable "s" format, and numbers use a fixed format with a period decimal separator and no
' grouping. VAT codes come from a shared VAT lookup when it has an external code, and otherwise
' from fixed fallbacks.
Partial Public Class ElectronicVouchers

    Private Shared Function SendInvoicesToTripletex(filename As String, orders As PELLANOR.SmartList(Of Order)) As String


        ' The output sits next to the given file with its extension replaced by ".csv". Append is
        ' False, so an existing file is overwritten, and text is written in code page 1252.
        Dim csvFile As String = System.IO.Path.ChangeExtension(filename, ".csv")
        Dim csv As New System.IO.StreamWriter(csvFile, False, System.Text.Encoding.GetEncoding(1252))

        ' Numbers follow this format instead of the current culture, so decimals always use "."
        ' and large values get no separators, whatever the machine's regional settings.
        Dim ni As New System.Globalization.NumberFormatInfo
        ni.NumberDecimalDigits = 2
        ni.NumberDecimalSeparator = "."
        ni.NumberGroupSeparator = String.Empty
        ni.NegativeSign = "-"

        ' Created only when the first order with an invoice fee is reached, then reused for all
        ' later fee rows.
        Dim printSetup As SetupPrinting = Nothing

        Dim columns As New List(Of String)
        columns.Add("INVOICE NO")
        columns.Add("INVOICE DATE")
        columns.Add("DUE DATE")
        columns.Add("KID")
        columns.Add("ORDER NO")
        columns.Add("ORDER DATE")
        columns.Add("REFERENCE NO")
        columns.Add("CUSTOMER NO")
        columns.Add("CUSTOMER NAME")
        columns.Add("POSTAL ADDR - LINE 1")
        columns.Add("POSTAL ADDR - LINE 2")
        columns.Add("POSTAL ADDR - POSTAL NO")
        columns.Add("POSTAL ADDR - CITY")
        columns.Add("ATTN - FIRST NAME")
        columns.Add("ATTN - LAST NAME")
        columns.Add("CUSTOMER EMAIL")
        columns.Add("DEPARTMENT NO")
        columns.Add("DEPARTMENT NAME")
        columns.Add("PROJECT NO")
        columns.Add("PROJECT NAME")
        columns.Add("DELIVERY DATE")
        columns.Add("ORDER LINE - PROD NO")
        columns.Add("ORDER LINE - PROD NAME")
        columns.Add("ORDER LINE - DESCRIPTION")
        columns.Add("ORDER LINE - UNIT PRICE")
        columns.Add("ORDER LINE - COUNT")
        columns.Add("ORDER LINE - DISCOUNT")
        columns.Add("ORDER LINE - VAT CODE")

        ' The header and every data row go through MakeCsv with the same ';' separator, so column
        ' positions line up.
        csv.WriteLine(MakeCsv(columns, ";"c))

        ' One lookup list is shared by every order line and fee row passed to GetClosestVat.
        Dim vatList As New PELLANOR.SmartList(Of Vat)(True)

        For Each o As Order In orders

            Dim attnSurname As String = String.Empty
            Dim attnName As String = String.Empty

            ' Splits at the last space: for "A B C", "A B" goes to ATTN - FIRST NAME and "C" to
            ' ATTN - LAST NAME. With no space the whole text goes to the first column, and a null
            ' reference leaves both empty.
            If o.YourRef IsNot Nothing Then
                Dim attnIndex As Integer = o.YourRef.LastIndexOf(" "c)
                If attnIndex < 0 Then
                    attnSurname = o.YourRef
                Else
                    attnSurname = o.YourRef.Substring(0, attnIndex)
                    attnName = o.YourRef.Substring(attnIndex + 1)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(o.Info) Then
                ' Handles both CRLF and bare LF line breaks, and skips blank lines so they produce
                ' no rows.
                For Each s As String In o.Info.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                    If Not String.IsNullOrWhiteSpace(s) Then
                        columns = New List(Of String)
                        columns.Add(o.InvoiceNo)
                        ' With no invoice date the order date is used, and the due date falls back
                        ' to that same chain.
                        columns.Add(o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("s"))
                        columns.Add(o.DueDate.GetValueOrDefault(o.InvoiceDate.GetValueOrDefault(o.OrderDate)).ToString("s"))
                        columns.Add(o.KidCode)
                        columns.Add(o.ID)
                        columns.Add(o.OrderDate.ToString("s"))
                        columns.Add(o.Reference)
                        columns.Add(o.GetCustomer.CustomerNo)
                        columns.Add(o.GetCustomer.Name)
                        columns.Add(o.GetCustomer.MailingAddress)
                        columns.Add(o.GetCustomer.MailingAddress2)
                        columns.Add(o.GetCustomer.MailingZip)
                        columns.Add(o.GetCustomer.MailingCity)
                        columns.Add(attnSurname)
                        columns.Add(attnName)
                        columns.Add(o.GetCustomer.InvoiceEmail)
                        ' A number of 0 means none and is written as an empty cell instead of "0".
                        columns.Add(If(o.Department.DepartmentNo = 0, String.Empty, o.Department.DepartmentNo))
                        columns.Add(o.Department.Name)
                        columns.Add(If(o.Project.ProjectNo = 0, String.Empty, o.Project.ProjectNo))
                        columns.Add(o.Project.Name)
                        columns.Add(o.DeliveryDate.GetValueOrDefault(o.OrderDate).ToString("s"))
                        ' Note rows carry only the text as description, with no product, no price,
                        ' count 0 and VAT code 3.
                        columns.Add(String.Empty)
                        columns.Add(String.Empty)
                        columns.Add(s)
                        columns.Add(String.Empty)
                        columns.Add(0)
                        columns.Add(String.Empty)
                        columns.Add(3)
                        csv.WriteLine(MakeCsv(columns, ";"c))
                    End If
                Next
            End If

            For Each ol As OrderLine In o.OrderLines
                columns = New List(Of String)
                columns.Add(o.InvoiceNo)
                columns.Add(o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("s"))
                columns.Add(o.DueDate.GetValueOrDefault(o.InvoiceDate.GetValueOrDefault(o.OrderDate)).ToString("s"))
                columns.Add(o.KidCode)
                columns.Add(o.ID)
                columns.Add(o.OrderDate.ToString("s"))
                columns.Add(o.Reference)
                columns.Add(o.GetCustomer.CustomerNo)
                columns.Add(o.GetCustomer.Name)
                columns.Add(o.GetCustomer.MailingAddress)
                columns.Add(o.GetCustomer.MailingAddress2)
                columns.Add(o.GetCustomer.MailingZip)
                columns.Add(o.GetCustomer.MailingCity)
                columns.Add(attnSurname)
                columns.Add(attnName)
                columns.Add(o.GetCustomer.InvoiceEmail)
                ' Department and project come from the order line here, while note and fee rows
                ' take them from the order.
                columns.Add(If(ol.Department.DepartmentNo = 0, String.Empty, ol.Department.DepartmentNo))
                columns.Add(ol.Department.Name)
                columns.Add(If(ol.Project.ProjectNo = 0, String.Empty, ol.Project.ProjectNo))
                columns.Add(ol.Project.Name)
                columns.Add(o.DeliveryDate.GetValueOrDefault(o.OrderDate).ToString("s"))
                columns.Add(ol.ArticleNo)
                columns.Add(ol.Article.Name)
                ' Null info gives an empty cell. CRLF becomes ", " and a remaining bare LF becomes
                ' "," with no space.
                columns.Add(ol.Info?.Replace(vbCrLf, ", ").Replace(vbLf, ","))
                ' Recovers the unit price before VAT and discount from the line amount. For
                ' example, amount 250, VAT 25, discount 20 and count 2 gives 250/1.25 = 200, then
                ' 200/0.8 = 250, then 250/2 = "125.0000". A 100% discount would divide by zero, so
                ' NetPrice is written instead.
                If ol.Discount <> 100 Then
                    columns.Add(((ol.Amount / (1 + ol.VatPercentage / 100)) / (1 - (ol.Discount / 100)) / ol.Count).ToString("f4", ni))
                Else
                    columns.Add(ol.NetPrice.ToString(ni))
                End If

                columns.Add(ol.Count.ToString(ni))
                columns.Add(ol.Discount.ToString(ni))
                ' Zero-VAT lines use the posting group's free VAT code, or "5" when that code is
                ' blank.
                If ol.VatPercentage = 0 Then
                    If String.IsNullOrWhiteSpace(ol.Article.PostingGroup.FreeVatCode) Then
                        columns.Add("5") 'brutto
                    Else
                        columns.Add(ol.Article.PostingGroup.FreeVatCode)
                    End If
                Else
                    ' Falls back to a code by rate when no VAT is found or it has no external
                    ' code. The first matching Case wins, so exactly 14 gives "33", 15 gives "31",
                    ' and 25 or 5 gives "3".
                    Dim vat As Vat = PostingGroup.GetClosestVat(vatList, ol.VatPercentage)
                    If vat Is Nothing OrElse String.IsNullOrWhiteSpace(vat.ExternalVatCode) Then
                        Select Case ol.VatPercentage
                            Case 6 To 14
                                columns.Add("33")
                            Case 14 To 20
                                columns.Add("31")
                            Case Else
                                columns.Add("3")
                        End Select
                    Else
                        columns.Add(vat.ExternalVatCode)
                    End If

                End If
                csv.WriteLine(MakeCsv(columns, ";"c))
            Next

            ' A fee row is written only for a non-zero fee, negative amounts included, and comes
            ' after all of that order's line rows.
            If Not o.InvoiceFeeAmount = 0 Then


                columns = New List(Of String)
                columns.Add(o.InvoiceNo) 'INVOICE NO
                columns.Add(o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("s")) 'INVOICE DATE
                columns.Add(o.DueDate.GetValueOrDefault(o.InvoiceDate.GetValueOrDefault(o.OrderDate)).ToString("s")) 'DUE DATE
                columns.Add(o.KidCode)
                columns.Add(o.ID) 'ORDER NO
                columns.Add(o.OrderDate.ToString("s")) 'ORDER DATE
                columns.Add(o.Reference) 'REFERENCE NO
                columns.Add(o.GetCustomer.CustomerNo) 'CUSTOMER NO
                columns.Add(o.GetCustomer.Name) 'CUSTOMER NAME
                columns.Add(o.GetCustomer.MailingAddress)
                columns.Add(o.GetCustomer.MailingAddress2)
                columns.Add(o.GetCustomer.MailingZip)
                columns.Add(o.GetCustomer.MailingCity)
                columns.Add(attnSurname) 'ATTN - FIRST NAME 
                columns.Add(attnName) 'ATTN - LAST NAME 
                columns.Add(o.GetCustomer.InvoiceEmail)
                columns.Add(If(o.Department.DepartmentNo = 0, String.Empty, o.Department.DepartmentNo))
                columns.Add(o.Department.Name)
                columns.Add(If(o.Project.ProjectNo = 0, String.Empty, o.Project.ProjectNo)) 'PROJECT NO
                columns.Add(o.Project.Name)
                columns.Add(o.DeliveryDate.GetValueOrDefault(o.OrderDate).ToString("s")) 'DELIVERY DATE
                If printSetup Is Nothing Then printSetup = New SetupPrinting
                ' A blank fee name is replaced by a default and stored on the shared setup object,
                ' so later fee rows keep that name.
                If String.IsNullOrWhiteSpace(printSetup.InvoiceFeeName) Then printSetup.InvoiceFeeName = "Ekspedisjonsgebyr"
                columns.Add("Altalio_gebyr") 'ORDER LINE - PROD NO
                columns.Add(printSetup.InvoiceFeeName) 'ORDER LINE - PROD NAME
                columns.Add(printSetup.InvoiceFeeName) 'ORDER LINE - DESCRIPTION
                ' With this format, "n" gives two decimals without grouping, so 1234.5 becomes
                ' "1234.50".
                columns.Add(o.InvoiceFeeAmount.ToString("n", ni)) 'ORDER LINE - UNIT PRICE
                ' The fee is always one unit with no discount, so its amount is the full line
                ' value.
                columns.Add(1) 'ORDER LINE - COUNT
                columns.Add(0) 'ORDER LINE - DISCOUNT

                ' Zero-rate fees always get "5", unlike order lines, which have no posting group
                ' to check here.
                If o.InvoiceFeeVat = 0 Then
                    columns.Add("5") 'brutto
                Else
                    Dim vat As Vat = PostingGroup.GetClosestVat(vatList, o.InvoiceFeeVat)
                    If vat Is Nothing OrElse String.IsNullOrWhiteSpace(vat.ExternalVatCode) Then
                        Select Case o.InvoiceFeeVat
                            Case 6 To 14
                                columns.Add("33")
                            Case 14 To 20
                                columns.Add("31")
                            Case Else
                                columns.Add("3")
                        End Select
                    Else
                        columns.Add(vat.ExternalVatCode)
                    End If
                End If

                csv.WriteLine(MakeCsv(columns, ";"c))

            End If

        Next

        ' Closing flushes buffered rows to disk, and the caller receives the path of the ".csv"
        ' file, not the name it passed in.
        csv.Close()

        Return csvFile

    End Function

End Class
