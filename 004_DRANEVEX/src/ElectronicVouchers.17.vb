' Writes vouchers out as Windows-1252 text files for import into an accounting package. One file
' lists customer details, and the other has one fixed-width line per voucher. Both methods take
' the same base file name and replace its extension, so "data.dat" gives "data.Cus.txt" and
' "data.txt" side by side. The customer method returns Nothing when no voucher has a customer, and
' the voucher method returns the path it wrote.
Imports System.Collections.Generic

Imports System.IO

Imports System.Text

Partial Public Class ElectronicVouchers

    ''' <summary>
    ''' Writes one tab-separated line for each voucher that has a customer. Zip and city share one
    ''' field, joined by two spaces. A customer on several vouchers is written once per voucher.
    ''' </summary>
    Private Shared Function MultiSoftCustomersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        FileName = IO.Path.ChangeExtension(FileName, "Cus.txt")

        ' False overwrites any existing file. The file is created even if no line follows.
        Dim sw As New IO.StreamWriter(FileName, False, Encoding.GetEncoding(1252))
        Dim HasCustomers As Boolean
        For Each Voucher In Vouchers
            If Voucher.Customer IsNot Nothing Then
                HasCustomers = True
                sw.Write(Voucher.Customer.CustomerNo)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.Name)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.MailingAddress)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.MailingZip)
                sw.Write("  ")
                sw.Write(Voucher.Customer.MailingCity)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.Telephone)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.Telefax)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.Contact)
                sw.Write(vbTab)
                sw.Write(Voucher.Customer.Email)
                sw.WriteLine()
            End If
        Next
        sw.Close()
        ' When no voucher has a customer, the empty file stays on disk but the caller gets Nothing
        ' instead of its path.
        If HasCustomers Then
            Return FileName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Each voucher becomes one fixed-width line. It starts with the number right-aligned in 6 and
    ''' the date twice as ddMMyy. Then come a two-digit voucher type, a 12-character description,
    ''' and the debit and credit accounts in 7 each, each followed by a two-character kind code. The
    ''' line ends with the amount, three dimensions, the due date, the number again and KidCode.
    ''' </summary>
    Private Shared Function MultiSoftVouchersToDisk(FileName As String, Vouchers As List(Of Voucher)) As String

        ' Supplies the configured voucher types read in the loop below.
        Dim Setup As New Setup
        FileName = IO.Path.ChangeExtension(FileName, ".txt")

        Dim sw As New IO.StreamWriter(FileName, False, Encoding.GetEncoding(1252))
        For Each Voucher In Vouchers
            sw.Write(Voucher.VoucherNo.ToString.PadLeft(6))
            sw.Write(Voucher.VoucherDate.ToString("ddMMyy"))
            sw.Write(Voucher.VoucherDate.ToString("ddMMyy"))

            ' Customer vouchers take the credit-note type when the amount is negative and the
            ' invoice type otherwise. All other vouchers take the general type. Configured values
            ' are zero-padded and cut to two characters, so "5" gives "05" and "123" gives "12".
            ' Empty settings fall back to 11, 12 and 06.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                If Voucher.Amount < 0 Then
                    If Setup.VoucherTypeCreditNote = String.Empty Then
                        sw.Write("11")
                    Else
                        sw.Write(Setup.VoucherTypeCreditNote.PadLeft(2, "0"c).Substring(0, 2))
                    End If
                Else
                    If Setup.VoucherTypeInvoice = String.Empty Then
                        sw.Write("12")
                    Else
                        sw.Write(Setup.VoucherTypeInvoice.PadLeft(2, "0"c).Substring(0, 2))
                    End If
                End If
            Else
                If Setup.VoucherTypeGeneral = String.Empty Then
                    sw.Write("06")
                Else
                    sw.Write(Setup.VoucherTypeGeneral.PadLeft(2, "0"c).Substring(0, 2))
                End If
            End If

            ' Left cuts the description at 12 characters and PadRight fills shorter ones, so the
            ' field is always 12 wide.
            sw.Write(Left(Voucher.Description, 12).PadRight(12))

            ' PadLeft only pads, so an account longer than 7 digits widens the line and shifts
            ' every later column.
            sw.Write(Voucher.Debit.ToString.PadLeft(7))

            ' Account kind code, "1" for customer accounts and "3" otherwise, then a fixed "0".
            ' The credit side repeats the same pair.
            If Voucher.AccountType = AccountTypeEnum.Customer Then
                sw.Write("1")
            Else
                sw.Write("3")
            End If
            sw.Write("0")

            sw.Write(Voucher.Credit.ToString.PadLeft(7))

            If Voucher.AccountType = AccountTypeEnum.Customer Then
                sw.Write("1")
            Else
                sw.Write("3")
            End If
            sw.Write("0")

            sw.Write("   ")
            sw.Write(Space(15))

            ' The "n" format uses the current culture with two decimals, so 1234.5 becomes
            ' "1,234.50" under en-US before padding to 15.
            sw.Write(Voucher.AccountingAmount.ToString("n").PadLeft(15))

            ' Dimensions are zero-filled to six digits, so 42 becomes "000042".
            sw.Write(Voucher.Department.ToString("000000"))
            sw.Write(Voucher.AcObject.ToString("000000"))
            sw.Write(Voucher.Project.ToString("000000"))
            sw.Write(Space(7))

            ' Six spaces stand in for a missing due date so the following columns stay aligned.
            If Voucher.DueDate.HasValue Then
                sw.Write(Voucher.DueDate.Value.ToString("ddMMyy"))
            Else
                sw.Write(Space(6))
            End If

            sw.Write(Space(5))
            ' The voucher number is repeated right-aligned in 12. KidCode follows unpadded as the
            ' last field.
            sw.Write(Voucher.VoucherNo.ToString.PadLeft(12))
            sw.Write(Voucher.KidCode)
            sw.WriteLine()
        Next
        sw.Close()

        Return FileName
    End Function
End Class
