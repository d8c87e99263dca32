' Builds a tab-separated POP report from a cash specification's orders in memory, then uploads it
' by FTP. Records run as follows: a 000 header; then, for each qualifying order, one 211 row per
' line followed by a 210 order row; then a 999 trailer with the row count. Write joins each
' record's fields.
Imports System.IO
Imports PELLANOR
Imports JSWC

Public Class ExportReports

	Public Shared Sub SendPOP(SelviFen As SelviFen, shopNo As String)
		Dim ftp As New Ftp()
		ftp.Server = "ftp.report-partner.example"
		ftp.User = "reportuser"
		ftp.Password = "<FTP_PASSWORD>"

		' Only the last three digits are kept, padded to four: 12345 gives "0345", which also
		' names the uploaded file.
		Dim salesNo As Integer = SelviFen.CashSpecificationNo Mod 1000
		Dim statusDisplay As Status
		statusDisplay = New Status("Genererer POP data")
		Dim ms As New MemoryStream()
		Dim writer As New StreamWriter(ms, System.Text.Encoding.GetEncoding(1252))

		Write(writer, vbTab, "000", Now.ToString("yyyy-MM-dd HH:mm"), "ALTALIO", "P", salesNo.ToString("0000"),
			  String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
			  String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
			  String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
			  String.Empty, String.Empty, String.Empty, String.Empty)
		Dim orderCounter, lineCounter As Integer
		orderCounter = 0
		lineCounter = 0
		For Each Order As Order In SelviFen.Orders
			orderCounter += 1
			statusDisplay.DisplayText("Genererer POP data. Ordre " & orderCounter & " av " & SelviFen.Orders.Count)
			' Orders whose customer company number is not exactly 13 characters are skipped and
			' add nothing to the count.
			If Order.Customer.CompanyNo.Length = 13 Then
				For Each OrderLine As OrderLine In Order.OrderLines
					lineCounter += 1
					' Quantity and amount are written unsigned, with the sign in its own field;
					' Count -2 and Amount -49.50 give "Return", "2", "-", "4950".
					Write(writer, vbTab, "211", shopNo, Order.InvoiceDate.Value.ToString("yyyy-MM-dd HH:mm"),
						  String.Empty, Order.ID, If(OrderLine.Count < 0, "Return", "Purchase"),
						  If(OrderLine.SizeColor.ID > 0, OrderLine.SizeColor.EanNoString, OrderLine.Article.FirstEanNo),
						  Math.Abs(OrderLine.Count).ToString("0"),
						  If(OrderLine.Count < 0, "-", "+"),
						  Math.Abs(OrderLine.Amount * 100).ToString("0"), String.Empty, String.Empty, String.Empty,
						  String.Empty, String.Empty, String.Empty, String.Empty)
				Next
				' The 210 row is counted too, so the trailer total covers both row kinds.
				lineCounter += 1
				Write(writer, vbTab, "210", shopNo, Order.InvoiceDate.Value.ToString("yyyy-MM-dd HH:mm"),
					  String.Empty, Order.ID, String.Empty, String.Empty, String.Empty, String.Empty,
					  Order.Customer.CompanyNo,
					  String.Empty, String.Empty, String.Empty, "+",
					  String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
					  String.Empty, "POP", String.Empty)
			End If
		Next
		Write(writer, vbTab, "999", lineCounter, salesNo.ToString("0000"), String.Empty, String.Empty)

		statusDisplay.DisplayText("Laster opp til FTP (" & ms.Length & ")")
		' Flush pushes the writer's buffered text into ms; without it the upload could lose the
		' tail.
		writer.Flush()
		ms.WriteTo(ftp.UploadFile("PPNPCK" & shopNo & "." & salesNo.ToString("0000")))
		ftp.CloseStream()
		writer.Close()
		statusDisplay.Unload()
	End Sub

	''' <summary>
	''' Fields are joined in the order passed, so each argument's position fixes its column.
	''' </summary>
	Private Shared Sub Write(writer As StreamWriter, separator As Char, ParamArray fields As String())
		writer.WriteLine(Join(fields, separator))
	End Sub

End Class
