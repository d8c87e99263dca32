' Each method writes a list of vouchers, or the customers referenced by them, to an export file
' and returns the path it actually wrote. The target extension is derived from the caller's file
' name. The voucher writers share the same decisions. Lines with a negative VatCode are skipped.
' The VAT code comes either from FreeVatCode or from the external code of the cached Vat entry.
' The voucher type code comes from Setup, based on account type and amount sign. The customer
' writers walk the same voucher list and pull customer data from each voucher's Customer, keeping
' only the first occurrence of a CustomerNo, except the last writer, which writes one line per
' voucher that has a customer.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports PELLANOR

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Writes one fixed-width record per voucher line and returns the new .txt path. The debit-side
    ''' block and the credit-side block are each 61 characters wide (8+12+41 or 8+12+1+10+10+20), so
    ''' a record's layout does not depend on the amount's sign. The record ends early, before the
    ''' customer block, when the voucher has no Customer.
    ''' </summary>
    Private Shared Function ZiriusVouchersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        ' A Setup instance supplies the voucher type codes written in the 2-character type field
        ' further down.
        Dim Setup As New DRANEVEX.Setup
        ' create a writer and open the file 
        FileName = System.IO.Path.ChangeExtension(FileName, ".txt")
        ' Passing False overwrites any existing file, and the text is written in Windows-1252.
        Dim tw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        ' write a line of text to the file 
        For Each O As Voucher In Vouchers
            ' Lines with a negative VatCode are excluded, as are lines whose amount rounds to zero
            ' at two decimals. For example, 0.004 rounds to 0.00 and is skipped, while 0.005
            ' rounds away from zero to 0.01 and is written.
            If O.VatCode >= 0 AndAlso Math.Round(O.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                '5
                tw.Write("00001")

                '6
                tw.Write(O.VoucherDate.Year.ToString("0000"))
                ' Year and month together form the 6-character period, for example year 7 and
                ' month 3 give "000703".
                tw.Write(O.VoucherDate.Month.ToString("00"))

                '8
                Dim VoucherStr As String = O.VoucherNo.ToString.PadLeft(8, "0")
                tw.Write(VoucherStr)

                '8
                Dim DateStr As String = O.VoucherDate.ToString("yyyyMMdd")
                tw.Write(DateStr)


                '8
                If O.DueDate.HasValue Then
                    ' A missing due date is written as eight zeros so the following columns keep
                    ' their positions.
                    tw.Write(O.DueDate.Value.ToString("yyyyMMdd"))
                Else
                    tw.Write("00000000")
                End If

                ' A negative amount puts an all-zero/blank debit block first and the real credit
                ' block second. A positive amount does the reverse. Both blocks are 61 characters
                ' wide.
                If O.Amount < 0 Then
                    '8
                    tw.Write(New String("0", 8))
                    '12
                    tw.Write(New String("0", 12))
                    ' 41
                    tw.Write(New String(" ", 41))
                    '8
                    If O.AccountType = AccountTypeEnum.Customer Then
                        ' For customer lines the 8-character account field is the constant 1500
                        ' zero-padded ("00001500"), and the Credit value goes into the
                        ' 12-character field. Other lines put Credit in the account field and
                        ' twelve zeros after it.
                        tw.Write(1500.ToString.PadLeft(8, "0"))
                        '12
                        tw.Write(O.Credit.ToString.PadLeft(12, "0"))
                    Else
                        '8
                        tw.Write(O.Credit.ToString.PadLeft(8, "0"))
                        '12
                        tw.Write(0.ToString.PadLeft(12, "0"))
                    End If
                    '1
                    If O.VatCode = 0 Then
                        ' With VatCode 0, only the first character of FreeVatCode is used, and an
                        ' empty free code becomes "0".
                        If O.FreeVatCode <> String.Empty Then
                            tw.Write(O.FreeVatCode.Substring(0, 1))
                        Else
                            tw.Write("0")
                        End If
                    Else
                        ' PadLeft(1, "0") turns an empty external code into "0", and Substring
                        ' keeps only the first character, so a code of "25" is written as "2".
                        tw.Write(Cache(Of Vat).GetID(O.VatCode).ExternalVatCode.PadLeft(1, "0").Substring(0, 1))
                    End If
                    '10
                    tw.Write(O.Department.ToString.PadRight(10, " "))
                    '10
                    tw.Write(O.Project.ToString.PadRight(10, " "))
                    '20
                    tw.Write(New String(" ", 20))

                Else
                    ' Mirror of the negative branch using Debit. The zero/blank credit block
                    ' follows below.
                    If O.AccountType = AccountTypeEnum.Customer Then
                        tw.Write(1500.ToString.PadLeft(8, "0"))
                        '12
                        tw.Write(O.Debit.ToString.PadLeft(12, "0"))
                    Else
                        '8
                        tw.Write(O.Debit.ToString.PadLeft(8, "0"))
                        '12
                        tw.Write(0.ToString.PadLeft(12, "0"))
                    End If
                    '1
                    If O.VatCode = 0 Then
                        ' Same one-character VAT rule as on the credit side.
                        If O.FreeVatCode <> String.Empty Then
                            tw.Write(O.FreeVatCode.Substring(0, 1))
                        Else
                            tw.Write("0")
                        End If
                    Else
                        ' An empty external code becomes "0", and a longer one is cut to its first
                        ' character.
                        tw.Write(Cache(Of Vat).GetID(O.VatCode).ExternalVatCode.PadLeft(1, "0").Substring(0, 1))
                    End If
                    '10
                    tw.Write(O.Department.ToString.PadRight(10, " "))
                    '10
                    tw.Write(O.Project.ToString.PadRight(10, " "))
                    '20
                    tw.Write(New String(" ", 20))
                    'Negative
                    '8
                    tw.Write(New String("0", 8))
                    '12
                    tw.Write(New String("0", 12))
                    '41
                    tw.Write(New String(" ", 41))
                End If

                '10
                If O.AccountType = AccountTypeEnum.Customer Then
                    ' Customer lines repeat the voucher number as a 10-digit reference. Other
                    ' lines write ten zeros and the general voucher type.
                    tw.Write(O.VoucherNo.ToString.PadLeft(10, "0"))
                    ' The 2-character type is the credit-note code for negative amounts and the
                    ' invoice code otherwise. PadLeft then Substring forces exactly two
                    ' characters, so "1" becomes "01" and an empty code becomes "00".
                    If O.Amount < 0 Then
                        '2
                        tw.Write(Setup.VoucherTypeCreditNote.PadLeft(2, "0").Substring(0, 2))
                    Else
                        ' Any characters beyond the second are dropped by Substring(0, 2).
                        tw.Write(Setup.VoucherTypeInvoice.PadLeft(2, "0").Substring(0, 2))
                    End If
                Else
                    '10
                    tw.Write(New String("0", 10))
                    '2
                    tw.Write(Setup.VoucherTypeGeneral.PadLeft(2, "0").Substring(0, 2))
                End If

                '20
                tw.Write(O.Description.PadRight(20, " ").Substring(0, 20))

                '12
                tw.Write((O.AccountingBrtoAmount * 100).ToString("000000000000"))
                '11
                tw.Write(New String("0", 11))
                '13
                tw.Write(New String("0", 13))
                '3
                tw.Write("   ")
                'kid
                '25

                If O.KidCode IsNot Nothing Then
                    ' PadRight followed by Substring gives exactly 25 characters, padding short
                    ' codes and cutting long ones. A Nothing code becomes 25 spaces.
                    tw.Write(O.KidCode.PadRight(25, " ").Substring(0, 25))
                Else
                    tw.Write(New String(" ", 25))
                End If
                '5
                tw.Write("     ")
                ' Customer name and address fields are only appended when a Customer is attached.
                ' Double quotes are stripped from each value, and each value is padded or cut to
                ' its exact width.
                If O.Customer IsNot Nothing Then
                    '35
                    tw.Write((O.Customer.Name.Replace("""", "").PadRight(35, " ").Substring(0, 35)))
                    '35
                    tw.Write((O.Customer.MailingAddress.Replace("""", "").PadRight(35, " ").Substring(0, 35)))
                    ' The second address line is followed by a 35-space block that stays empty.
                    tw.Write((O.Customer.MailingAddress2.Replace("""", "").PadRight(35, " ").Substring(0, 35)))
                    ' This empty 35-character field keeps the zip and city at their fixed offsets.
                    tw.Write(New String(" ", 35))
                    '8 (Ladden numerik, men indicerad med mellanslag)
                    tw.Write((O.Customer.MailingZip.Replace("""", "").PadRight(8, " ").Substring(0, 8)))
                    '27 (Posten)
                    tw.Write((O.Customer.MailingCity.Replace("""", "").PadRight(27, " ").Substring(0, 27)))
                End If
                ' One physical line per exported voucher line.
                tw.WriteLine()
            End If
        Next

        ' close the stream 
        tw.Close()

        ' The caller receives the path with the changed extension, for example "out.dat" becomes
        ' "out.txt".
        Return FileName
    End Function
    ''' <summary>
    ''' Writes the distinct customers of the voucher list as indented XML and returns the path.
    ''' Path.ChangeExtension inserts the dot itself, so "export.dat" becomes "export.Cus.xml".
    ''' </summary>
    Private Shared Function MamutCustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        FileName = System.IO.Path.ChangeExtension(FileName, "Cus.xml")
        ' XmlTextWriter writes an XML declaration naming this ISO-8859-1 encoding.
        Dim XmlFile As New XmlTextWriter(FileName, System.Text.Encoding.GetEncoding(28591))
        XmlFile.Formatting = Formatting.Indented
        XmlFile.WriteStartDocument()
        XmlFile.WriteStartElement("GBACX10") 'default
        ' The customer list sits inside the default root element, and both are left open until the
        ' end of the document.
        XmlFile.WriteStartElement("CUSTOMERLIST")

        ' Holds the customer numbers already written, so a customer referenced by several vouchers
        ' appears once, in the order first seen.
        Dim CustomersExported As New List(Of Integer)
        For Each O As Voucher In Vouchers
            If O.Customer IsNot Nothing AndAlso Not CustomersExported.Contains(O.Customer.CustomerNo) Then
                CustomersExported.Add(O.Customer.CustomerNo)
                XmlFile.WriteStartElement("CUSTOMER")
                ' The integer customer number is converted implicitly to the string the writer
                ' expects.
                XmlFile.WriteElementString("CONTID", O.Customer.CustomerNo)
                XmlFile.WriteElementString("CONTNAME", O.Customer.Name)
                XmlFile.WriteElementString("STREET", O.Customer.MailingAddress)
                XmlFile.WriteElementString("ZIPCODE", O.Customer.MailingZip)
                XmlFile.WriteElementString("CITY", O.Customer.MailingCity)
                XmlFile.WriteElementString("PHONE1", O.Customer.Telephone)
                XmlFile.WriteElementString("FAX1", O.Customer.Telefax)
                XmlFile.WriteElementString("EMAIL", O.Customer.Email)
                XmlFile.WriteEndElement()
            End If
        Next
        ' WriteEndDocument closes both still-open elements, CUSTOMERLIST and the root, before the
        ' file is closed.
        XmlFile.WriteEndDocument()
        XmlFile.Close()

        Return FileName
    End Function

    ''' <summary>
    ''' Writes one semicolon-separated line per distinct customer and returns the "….Cus.txt" path.
    ''' Each line is built from a fixed array of 30 cells, whose positions define the columns.
    ''' </summary>
    Private Shared Function GBAC15CustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        FileName = System.IO.Path.ChangeExtension(FileName, "Cus.txt")
        Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

        Dim CustomersExported As New List(Of Integer)
        For Each O As Voucher In Vouchers
            If O.Customer IsNot Nothing AndAlso Not CustomersExported.Contains(O.Customer.CustomerNo) Then
                ' Cells(29) declares indexes 0 to 29. Positions not assigned below remain Nothing
                ' and become empty columns.
                Dim Cells(29) As String
                CustomersExported.Add(O.Customer.CustomerNo)

                Cells(0) = "GBAC15"
                With O.Customer
                    Cells(1) = .CustomerNo
                    Cells(2) = .Name
                    Cells(3) = .MailingAddress
                    Cells(4) = .MailingZip
                    Cells(5) = .MailingCity
                    Cells(8) = .Telephone
                    Cells(9) = .Telefax
                    Cells(10) = .Email

                    ' Cells(28) always receives the digits of CompanyNo as returned by
                    ' GetOnlyDigits.
                    Cells(28) = UBL.GetOnlyDigits(.CompanyNo)
                    ' The check is case-sensitive, so only a lowercase "mva" copies the same
                    ' digits into Cells(29).
                    If .CompanyNo.Contains("mva") Then
                        Cells(29) = UBL.GetOnlyDigits(.CompanyNo)
                    End If
                End With
                ' MakeFields joins the 30 cells with ';' into one line.
                Writer.WriteLine(ElectronicVouchers.MakeFields(";"c, Cells))
            End If
        Next

        ' close the stream 
        Writer.Close()

        ' The path is returned even if no customer line was written.
        Return FileName
    End Function

    ''' <summary>
    ''' Writes one semicolon-separated line per voucher line with a non-negative VatCode and returns
    ''' the .txt path. CustomerAccount replaces the account on customer lines. AR10Format leaves the
    ''' default VAT code empty and swaps the department and project columns.
    ''' </summary>
    Private Shared Function MamutVouchersToDisk(FileName As String, Vouchers As List(Of Voucher), CustomerAccount As String, Optional AR10Format As Boolean = False) As String
        Dim Setup As New DRANEVEX.Setup

        ' create a writer and open the file 
        FileName = System.IO.Path.ChangeExtension(FileName, ".txt")
        ' Overwrites any existing file, using Windows-1252.
        Dim tw As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        ' This format gives amounts like "1234.50" or "-3.00", with a dot separator and no
        ' thousands grouping, whatever the current culture is.
        Dim NumberFormatInfo As New System.Globalization.NumberFormatInfo
        NumberFormatInfo.NumberDecimalDigits = 2
        NumberFormatInfo.NumberDecimalSeparator = "."
        NumberFormatInfo.NumberGroupSeparator = String.Empty
        NumberFormatInfo.NegativeSign = "-"

        ' Sorts the caller's list in place using Voucher's own ordering. The voucher type below is
        ' only re-evaluated when the voucher number changes, so it depends on this order.
        Vouchers.Sort()

        Dim CurrentVoucherNo As Integer
        ' The integer 1 is stored as the string "1". This value is also written for lines whose
        ' number matches CurrentVoucherNo before any type was chosen, for example voucher number 0
        ' on the first line.
        Dim CurrentVoucherType As String = 1
        Dim ComputerCustomerID As Integer
        ' A non-numeric, empty or zero CustomerAccount leaves the ID at 0, which is then replaced
        ' by 1510.
        Integer.TryParse(CustomerAccount, ComputerCustomerID)
        If ComputerCustomerID = 0 Then ComputerCustomerID = 1510


        For Each O As Voucher In Vouchers
            If O.VatCode >= 0 Then

                tw.Write("GBAT10")
                tw.Write(";"c)
                tw.Write(O.VoucherNo)
                tw.Write(";"c)
                tw.Write(O.VoucherDate.ToString("yyyyMMdd"))
                tw.Write(";"c)
                ' Only the first line of each voucher number decides the type. Later lines with
                ' the same number repeat CurrentVoucherType.
                If CurrentVoucherNo <> O.VoucherNo Then
                    ' Customer lines from the invoice journal get the credit-note or invoice type
                    ' by amount sign. An empty Setup code falls back to 1.
                    If O.VoucherOrigin = VoucherOriginEnum.InvoiceJournal AndAlso O.AccountType = AccountTypeEnum.Customer Then
                        If O.Amount < 0 Then
                            If Setup.VoucherTypeCreditNote = String.Empty Then
                                tw.Write(1)
                                CurrentVoucherType = 1
                            Else
                                tw.Write(Setup.VoucherTypeCreditNote)
                                CurrentVoucherType = Setup.VoucherTypeCreditNote
                            End If
                        Else
                            If Setup.VoucherTypeInvoice = String.Empty Then
                                tw.Write(1)
                                CurrentVoucherType = 1
                            Else
                                tw.Write(Setup.VoucherTypeInvoice)
                                CurrentVoucherType = Setup.VoucherTypeInvoice
                            End If
                        End If
                    Else
                        'Dagbokstransaksjon
                        If Setup.VoucherTypeGeneral = String.Empty Then
                            tw.Write(1)
                            CurrentVoucherType = 1
                        Else
                            tw.Write(Setup.VoucherTypeGeneral)
                            CurrentVoucherType = Setup.VoucherTypeGeneral
                        End If
                    End If
                    ' Remembers the number so the following lines of the same voucher reuse the
                    ' type chosen here.
                    CurrentVoucherNo = O.VoucherNo
                Else
                    ' Repeats the type chosen for the first line of this voucher number.
                    tw.Write(CurrentVoucherType)
                End If
                '5
                tw.Write(";"c)
                ' Month and year are written without padding, for example March gives "3".
                tw.Write(Month(O.VoucherDate))
                tw.Write(";"c)
                '7
                tw.Write(Year(O.VoucherDate))
                tw.Write(";"c)
                ' Customer lines post to the shared customer account, and the voucher's own
                ' Account goes into field 13 instead.
                If O.AccountType = AccountTypeEnum.Customer Then
                    tw.Write(ComputerCustomerID)
                Else
                    tw.Write(O.Account)
                End If

                '9
                tw.Write(";"c)
                ' With VatCode 0, the free code is used if present. Otherwise "1" is written, or
                ' nothing in AR10 format.
                If O.VatCode = 0 Then
                    If O.FreeVatCode <> String.Empty Then
                        tw.Write(O.FreeVatCode)
                    ElseIf Not AR10Format Then
                        tw.Write("1")
                    End If
                Else
                    tw.Write(Cache(Of Vat).GetID(O.VatCode).ExternalVatCode)
                End If

                '11
                tw.Write(";"c)
                ' Uses the culture-independent format set up above.
                tw.Write(O.BrtoAmount.ToString("n", NumberFormatInfo))

                '12
                tw.Write(";"c)
                ' Every path through this block writes five separators after field 12. A customer
                ' with a positive ID fills name, address, zip and city. Anything else leaves those
                ' columns empty.
                If O.AccountType = AccountTypeEnum.Customer Then
                    '13
                    tw.Write(O.Account)
                    '14 ctx=14
                    tw.Write(";"c)
                    '15 ship addr1
                    tw.Write(";"c)
                    '16 ship zip
                    If O.Customer IsNot Nothing AndAlso O.Customer.ID > 0 Then
                        ' Values are written raw and are not quoted or checked for semicolons.
                        tw.Write(O.Customer.Name)
                        tw.Write(";"c)
                        tw.Write(O.Customer.MailingAddress)
                        tw.Write(";"c)
                        tw.Write(O.Customer.MailingZip)
                        tw.Write(";"c)
                        tw.Write(O.Customer.MailingCity)
                    Else
                        '15 ship addr1
                        tw.Write(";"c)
                        '16 ship zip
                        tw.Write(";"c)
                        '17 ship city
                        tw.Write(";"c)
                    End If
                Else
                    '13
                    tw.Write(";"c)
                    '14 ctx=14
                    tw.Write(";"c)
                    '15 ship addr1
                    tw.Write(";"c)
                    '16 ship zip
                    tw.Write(";"c)
                    '17 ship city
                    tw.Write(";"c)
                End If


                '18 termbegdate
                tw.Write(";"c)
                '19 termno
                '20 KID
                '21
                '22

                If O.DueDate.HasValue Then
                    ' With a due date, three fields are filled: voucher number, KID and due date.
                    ' Without one, the same two separators are written empty, so the column count
                    ' stays the same.
                    tw.Write(O.VoucherNo)
                    tw.Write(";"c)
                    tw.Write(O.KidCode)
                    tw.Write(";"c)
                    tw.Write(O.DueDate.Value.ToString("yyyyMMdd"))
                Else
                    '19
                    tw.Write(";"c)
                    '20
                    tw.Write(";"c)
                    '21
                End If

                '23
                tw.Write(";"c)
                '24
                tw.Write(";"c)
                '25
                tw.Write(";"c)
                '26 bokföringstext
                tw.Write(O.Description)
                '27 ordertext
                tw.Write(";"c)
                ' The description fills both the posting-text and the order-text columns.
                tw.Write(O.Description)
                '28 leveranstext
                tw.Write(";"c)
                '29 kst
                '30 proj
                tw.Write(";"c)
                ' The standard layout puts project before department, while AR10 puts department
                ' first. Zero or negative values leave the column empty.
                If Not AR10Format Then
                    If O.Project > 0 Then
                        tw.Write((O.Project))
                    End If
                    tw.Write(";"c)
                    If O.Department > 0 Then
                        tw.Write((O.Department))
                    End If
                Else
                    ' AR10 order: department then project.
                    If O.Department > 0 Then
                        tw.Write((O.Department))
                    End If
                    tw.Write(";"c)
                    If O.Project > 0 Then
                        tw.Write((O.Project))
                    End If
                End If
                '31 analys
                tw.Write(";"c)
                ' antal
                tw.Write(";"c)
                ' konto status
                tw.Write("T")
                ' belopp
                tw.Write(";"c)
                ' The amount is repeated in the last column, and the line ends with a trailing
                ' ';'.
                tw.Write(O.BrtoAmount.ToString("n", NumberFormatInfo))
                tw.WriteLine(";"c)
            End If
        Next

        ' close the stream 
        tw.Close()

        Return FileName
    End Function

    ''' <summary>
    ''' Writes an XML document with fixed default settings, then the distinct customers, then a
    ''' single transaction bundle holding one Voucher element per line with a non-negative VatCode.
    ''' The list must contain at least one voucher, because the accounting period is taken from
    ''' Vouchers(0).
    ''' </summary>
    Private Shared Function DIDataToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        Dim Setup As New DRANEVEX.Setup
        FileName = System.IO.Path.ChangeExtension(FileName, ".xml")
        ' The declaration names ISO-8859-1. Unlike the customer-only XML writer, no indentation is
        ' set.
        Dim XmlFile As New XmlTextWriter(FileName, System.Text.Encoding.GetEncoding(28591))
        XmlFile.WriteStartDocument()
        XmlFile.WriteStartElement("DISYSTEMER") 'default
        XmlFile.WriteStartElement("DefaultValue")
        XmlFile.WriteElementString("Operation", "ChangeOrNew") 'default
        XmlFile.WriteElementString("Control", "Yes") 'default
        XmlFile.WriteElementString("System", "DI-Regnskap") 'default
        XmlFile.WriteElementString("Register", "Transaction") 'default
        XmlFile.WriteEndElement() '</DefaultValue>

        ' First pass: each CustomerNo is written once, before the transaction block.
        Dim CustomersExported As New List(Of Integer)
        For Each O As Voucher In Vouchers
            If O.Customer IsNot Nothing AndAlso Not CustomersExported.Contains(O.Customer.CustomerNo) Then
                CustomersExported.Add(O.Customer.CustomerNo)
                XmlFile.WriteStartElement("Customer")
                XmlFile.WriteElementString("AccountNumber", O.Customer.CustomerNo)
                XmlFile.WriteElementString("AccountName", O.Customer.Name)
                XmlFile.WriteElementString("Address1", O.Customer.MailingAddress)
                XmlFile.WriteElementString("Address2", O.Customer.MailingAddress2)
                XmlFile.WriteElementString("PostalCode", O.Customer.MailingZip)
                XmlFile.WriteElementString("City", O.Customer.MailingCity)
                XmlFile.WriteElementString("Phone", O.Customer.Telephone)
                XmlFile.WriteElementString("Fax", O.Customer.Telefax)
                XmlFile.WriteEndElement() '</Customer>
            End If
        Next

        XmlFile.WriteStartElement("Transaction")
        XmlFile.WriteElementString("Bundle", 1)     'default
        XmlFile.WriteElementString("BundleDescription", "GaldeRel journal")     'default
        ' The period is the last day of the first voucher's month, formatted ddMMyy. For example,
        ' a February voucher in a non-leap year gives day 28, and other vouchers' months are not
        ' considered.
        XmlFile.WriteElementString("AccountingPeriod", New DateTime(Vouchers(0).VoucherDate.Year, Vouchers(0).VoucherDate.Month, Date.DaysInMonth(Vouchers(0).VoucherDate.Year, Vouchers(0).VoucherDate.Month)).ToString("ddMMyy"))
        ' The bundle date is today's date, not a voucher date.
        XmlFile.WriteElementString("BundleDate", DateTime.Today.ToString("ddMMyyyy"))
        Dim NumberFormatInfo As New System.Globalization.NumberFormatInfo
        NumberFormatInfo.NumberDecimalDigits = 2
        NumberFormatInfo.NumberDecimalSeparator = "."
        NumberFormatInfo.NumberGroupSeparator = String.Empty
        NumberFormatInfo.NegativeSign = "-"
        ' Same culture-independent amount format as the semicolon writer, for example "1234.50".
        For Each O As Voucher In Vouchers
            If O.VatCode >= 0 Then

                XmlFile.WriteStartElement("Voucher")
                If O.AccountType = AccountTypeEnum.Customer Then
                    ' The type depends only on account type and amount sign. Customer credit notes
                    ' default to 2, and invoices and general lines default to 1.
                    If O.Amount < 0 Then
                        If Setup.VoucherTypeCreditNote = String.Empty Then
                            XmlFile.WriteElementString("VoucherKind", 2) 'default
                        Else
                            XmlFile.WriteElementString("VoucherKind", Setup.VoucherTypeCreditNote)
                        End If
                    Else
                        If Setup.VoucherTypeInvoice = String.Empty Then
                            XmlFile.WriteElementString("VoucherKind", 1)
                        Else
                            XmlFile.WriteElementString("VoucherKind", Setup.VoucherTypeInvoice)
                        End If
                    End If
                Else
                    'Dagbokstransaksjon
                    If Setup.VoucherTypeGeneral = String.Empty Then
                        XmlFile.WriteElementString("VoucherKind", 1)
                    Else
                        XmlFile.WriteElementString("VoucherKind", Setup.VoucherTypeGeneral)
                    End If
                End If
                XmlFile.WriteElementString("VoucherNumber", O.VoucherNo)
                XmlFile.WriteElementString("VoucherDate", O.VoucherDate.ToString("ddMMyyyy"))
                ' DueDate is emitted only when the voucher has one.
                If O.DueDate.HasValue Then XmlFile.WriteElementString("DueDate", O.DueDate.Value.ToString("ddMMyyyy"))
                ' Tax code fallbacks: 9 when VatCode is 0 without a free code, and 1 when the
                ' cached Vat has no external code.
                If O.VatCode = 0 Then
                    If O.FreeVatCode <> String.Empty Then
                        XmlFile.WriteElementString("TaxCode", O.FreeVatCode) 'default
                    Else
                        XmlFile.WriteElementString("TaxCode", 9) 'default
                    End If
                Else
                    If Cache(Of Vat).GetID(O.VatCode).ExternalVatCode <> String.Empty Then
                        XmlFile.WriteElementString("TaxCode", Cache(Of Vat).GetID(O.VatCode).ExternalVatCode) 'default
                    Else
                        XmlFile.WriteElementString("TaxCode", 1) 'default
                    End If
                End If
                XmlFile.WriteElementString("VoucherText", O.Description)
                ' In VB a Nothing string compares equal to String.Empty, so a missing KID omits
                ' the element.
                If O.KidCode <> String.Empty Then XmlFile.WriteElementString("KID", O.KidCode)
                If O.Department > 0 Then XmlFile.WriteElementString("DepartmentNumber", O.Department)
                ' Debit and credit account elements are emitted only for positive account numbers,
                ' and the same applies to department and project.
                If O.Debit > 0 Then XmlFile.WriteElementString("DebitAccountNumber", O.Debit)
                If O.Credit > 0 Then XmlFile.WriteElementString("CreditAccountNumber", O.Credit)
                ' AccountingBrtoAmount, not BrtoAmount, is the amount written here.
                XmlFile.WriteElementString("Amount", O.AccountingBrtoAmount.ToString("n", NumberFormatInfo)) 'default
                If O.Project > 0 Then XmlFile.WriteElementString("ProjectNumber", O.Project)
                ' The supplier invoice number is skipped when InvoiceNo is 0.
                If O.InvoiceNo <> 0 Then XmlFile.WriteElementString("SupplierInvoiceNumber", O.InvoiceNo.ToString) 'default

                XmlFile.WriteEndElement() '</Voucher>
            End If
        Next
        ' Closes Transaction and the root explicitly, in reverse order of opening.
        XmlFile.WriteEndElement() '</Transaction>
        XmlFile.WriteEndElement() '</DISYSTEMER>
        XmlFile.WriteEndDocument()
        XmlFile.Close()

        Return FileName
    End Function

    ''' <summary>
    ''' Writes a header followed by one quoted, space-separated customer line for every voucher that
    ''' has a Customer, with no deduplication. It returns the "….Cus.txt" path, or Nothing when no
    ''' customer line was written.
    ''' </summary>
    Private Shared Function BusinessCustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        Dim ReturnValue As String
        FileName = System.IO.Path.ChangeExtension(FileName, "Cus.txt")
        Dim Writer As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))
        Writer.WriteLine("@IMPORT_METHOD(1)")
        ' The header names seven columns, and each line below writes exactly seven quoted values
        ' in this order.
        Writer.WriteLine("@Actor (=CustNo, Nm, Ad1, Ad2, PNo, PArea, Phone)")

        Dim WasWritten As Boolean
        For Each O As Voucher In Vouchers
            ' A customer referenced by several vouchers is written once per voucher.
            If O.Customer IsNot Nothing Then
                WasWritten = True
                Writer.Write(""""c)
                Writer.Write(O.Customer.CustomerNo)
                Writer.Write(""" """)
                Writer.Write(O.Customer.Name)
                Writer.Write(""" """)
                Writer.Write(O.Customer.MailingAddress)
                Writer.Write(""" """)
                ' The Ad2 column is filled from VisitingAddress, not from MailingAddress2.
                Writer.Write(O.Customer.VisitingAddress)
                Writer.Write(""" """)
                Writer.Write(O.Customer.MailingZip)
                Writer.Write(""" """)
                Writer.Write(O.Customer.MailingCity)
                Writer.Write(""" """)
                Writer.Write(O.Customer.Telephone)
                Writer.Write(""""c)
                Writer.WriteLine()
            End If
        Next

        ' close the stream 
        Writer.Close()

        ' The file, with its two header lines, has already been created either way. Nothing only
        ' tells the caller that it holds no customers.
        If WasWritten Then
            ReturnValue = FileName
        Else
            ReturnValue = Nothing
        End If
        Return ReturnValue
    End Function

End Class
