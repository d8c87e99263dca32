' Generates a day's point-of-purchase export in memory and uploads it over FTP. SendPOP writes a
' 000 header, then for each order whose customer company number has exactly 13 characters, one 211
' record per order line followed by one 210 record, and finally a 999 trailer. Every record passes
' through Write into a Windows-1252 StreamWriter over a MemoryStream, which is flushed before the
' buffer is copied to the upload stream. A Status window shows progress until it is unloaded.
Imports System.IO
Imports PELLANOR
Imports JSWC

Public Class ExportReports

    Public Shared Sub SendPOP(ByVal SelviFen As SelviFen, ByVal shopNo As String)
        Dim Ftp As New Ftp
        Dim _status As Status
        Dim enc As New MemoryStream()
        Dim strmwtr As New StreamWriter(enc, System.Text.Encoding.GetEncoding(1252))

        With Ftp
            .Server = "ftp.popreceiver.example"
            .User = "popuser"
            .Password = "<FTP_PASSWORD>"
        End With

        ' Only the last three digits are kept, then padded to four, so 12345 gives "0345"; this
        ' appears in the header, the trailer and the file name.
        Dim cashSpecNo As Integer = SelviFen.CashSpecificationNo Mod 1000

        _status = New Status("Genererer POP data")

        Write(strmwtr, vbTab, "000", Date.Now.ToString("yyyy-MM-dd HH:mm"), "ALTALIO", "P", cashSpecNo.ToString("0000"), _
        String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, _
        String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, _
        String.Empty, String.Empty, String.Empty)
        '000 End

        Dim ordercount As Integer = 0
        ' Counts the 211 and 210 records for the 999 trailer; the header is not included.
        Dim totalrc As Integer = 0

        For Each order As Order In SelviFen.Orders
            ordercount += 1

            _status.DisplayText("Genererer POP data. Ordre " & ordercount & " av " & SelviFen.Orders.Count)

            ' Orders with any other company number length add no records and no count.
            If order.Customer.CompanyNo.Length = 13 Then
                For Each tline As OrderLine In order.OrderLines
                    '211 Start

                    totalrc += 1

                    ' The sign of Count picks Return/Purchase and "-"/"+". Quantity and amount are
                    ' written unsigned, the amount in hundredths: Count -1 with Amount -49.90
                    ' gives "Return", "1", "-", "4990".
                    Write(strmwtr, vbTab, _
                    "211", shopNo, order.InvoiceDate.Value.ToString("yyyy-MM-dd HH:mm"), String.Empty, order.ID, _
                    If(tline.Count < 0, "Return", "Purchase"), If(tline.SizeColor.ID > 0, tline.SizeColor.EanNoString, tline.Article.FirstEanNo), _
                    Math.Abs(tline.Count).ToString("0"), If(tline.Count < 0, "-", "+"), Math.Abs((tline.Amount * 100)).ToString("0"), _
                    String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)

                    '211 Slutt

                Next

                totalrc += 1

                Write(strmwtr, vbTab, _
                "210", shopNo, order.InvoiceDate.Value.ToString("yyyy-MM-dd HH:mm"), String.Empty, order.ID, _
                String.Empty, String.Empty, String.Empty, String.Empty, order.Customer.CompanyNo, _
                String.Empty, String.Empty, String.Empty, "+", String.Empty, String.Empty, String.Empty, String.Empty, _
                String.Empty, String.Empty, String.Empty, String.Empty, "POP", String.Empty)

            End If
        Next

        Write(strmwtr, vbTab, "999", totalrc, cashSpecNo.ToString("0000"), String.Empty, String.Empty)
        '999 End

        _status.DisplayText("Laster opp til FTP (" & enc.Length & ")")
        ' Without this flush, text still buffered in the writer would be missing from the uploaded
        ' bytes.
        strmwtr.Flush()

        enc.WriteTo(Ftp.UploadFile("PPNPCK" & shopNo & "." & cashSpecNo.ToString("0000")))
        Ftp.CloseStream()
        strmwtr.Close()

        _status.Unload()
    End Sub

    ''' <summary>
    ''' Joins the fields with the separator into one record and ends it with the writer's line
    ''' terminator.
    ''' </summary>
    Private Shared Sub Write(ByVal writer As StreamWriter, ByVal separator As Char, ByVal ParamArray fields As String())
        writer.WriteLine(Join(fields, separator))
    End Sub

End Class
