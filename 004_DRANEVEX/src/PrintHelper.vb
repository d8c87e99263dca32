' Holds shared fonts and alignment formats for printed documents, and draws a three-line company
' footer at the bottom of the printable area. The shared constructor builds the fonts and formats
' once, before first use. PrintCompanyInfoAtBottom draws with them and returns the footer's top,
' so a caller can keep its own content above it.
Imports System.Drawing.Printing

Public Class PrintHelper

	Public Shared FrmBldFont As Font
	Public Shared FrmFont As Font
	Public Shared Center As StringFormat
	Public Shared Right As StringFormat

	''' <summary>
	''' A Font created for a family that isn't installed reports a different Name, so each font
	''' falls back to Arial one point smaller.
	''' </summary>
	Shared Sub New()
		FrmFont = New Font("Calibri", 7.5, FontStyle.Regular)
		If FrmFont.Name <> "Calibri" Then
			FrmFont = New Font("Arial", 6.5, FontStyle.Regular)
		End If

		FrmBldFont = New Font("Calibri", 7.5, FontStyle.Bold)
		If FrmBldFont.Name <> "Calibri" Then
			FrmBldFont = New Font("Arial", 6.5, FontStyle.Bold)
		End If


		Center = New StringFormat
		Center.Alignment = StringAlignment.Center
		Center.FormatFlags = 0

		Right = New StringFormat
		Right.Alignment = StringAlignment.Far
		Right.FormatFlags = 0
	End Sub

	Public Shared Function PrintCompanyInfoAtBottom(e As PrintPageEventArgs, setup As Setup, Optional culture As Globalization.CultureInfo = Nothing) As Single
		If culture Is Nothing Then culture = Globalization.CultureInfo.GetCultureInfo(1044)

		Dim y As Single
		' The bottom edge is the printable height offset by the clip top, but never lower than
		' 10 units above the page bottom. Room for one bold and two regular lines is then
		' taken off; for example, a bottom of 1090 with heights 12 and 11 gives a footer top
		' of 1056.
		y = e.PageSettings.PrintableArea.Height + e.Graphics.VisibleClipBounds.Top
		If y > e.PageBounds.Bottom + e.Graphics.VisibleClipBounds.Top - 10 Then
			y = e.PageBounds.Bottom + e.Graphics.VisibleClipBounds.Top - 10
		End If
		y = y - FrmBldFont.GetHeight(e.Graphics) - (FrmFont.GetHeight(e.Graphics) * 2)

		Dim x As Single = e.Graphics.VisibleClipBounds.Left
		Dim Width As Single = x + e.PageSettings.PrintableArea.Width
		Dim yPos As Single = y

		e.Graphics.DrawLine(Pens.Black, x, yPos, Width, yPos)

		e.Graphics.DrawString(setup.Name, FrmBldFont, Brushes.Black, New RectangleF(x, yPos, Width - x, FrmBldFont.GetHeight(e.Graphics)), Center)
		yPos = yPos + FrmBldFont.GetHeight(e.Graphics)
		Dim Line As String
		Line = setup.MailingAddress & ", " & setup.MailingZip & " " & setup.MailingCity
		If setup.VisitingAddress <> String.Empty Then
			Line = Line & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", culture) & ": " & setup.VisitingAddress & ", " & setup.VisitingZip & " " & setup.VisitingCity
		End If
		If setup.Telephone <> String.Empty Then
			Line = Line & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", culture) & ": " & setup.Telephone
		End If
		If setup.Telefax <> String.Empty Then
			Line = Line & " - " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", culture) & ": " & setup.Telefax
		End If
		e.Graphics.DrawString(Line, FrmFont, Brushes.Black, New RectangleF(x, yPos, Width - x, yPos), Center)
		yPos = yPos + FrmFont.GetHeight(e.Graphics)
		Line = String.Empty
		' Items get a " - " separator only after the first non-empty one, so a footer with no
		' email starts directly with the web address.
		If setup.CompanyEmail <> String.Empty Then
			Line = Line & setup.CompanyEmail
		End If
		If setup.CompanyWeb <> String.Empty Then
			Line = Line & If(String.IsNullOrEmpty(Line), Nothing, " - ") & setup.CompanyWeb
		End If
		If setup.CompanyNo <> String.Empty Then
			Line = Line & If(String.IsNullOrEmpty(Line), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", culture) & ": " & setup.CompanyNo
		End If
		If setup.IBAN <> String.Empty Then
			Line = Line & If(String.IsNullOrEmpty(Line), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", culture) & ": " & setup.IBAN
		End If
		If setup.BIC <> String.Empty Then
			Line = Line & If(String.IsNullOrEmpty(Line), Nothing, " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", culture) & ": " & setup.BIC
		End If
		e.Graphics.DrawString(Line, FrmFont, Brushes.Black, New RectangleF(x, yPos, Width - x, yPos), Center)

		' Returned 2 units above the footer rule; the caller treats it as the lowest y for
		' body content.
		Return y - 2
	End Function

End Class
