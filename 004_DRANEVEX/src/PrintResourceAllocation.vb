' Prints one page describing a resource allocation: the resource name as a large centred title,
' then label and value rows. Print stores the allocation, builds a PrintDocument and starts it.
' The BeginPrint handler caches the printable width and height, and the PrintPage handler then
' lays out the page from those cached fields. PrintPage never sets HasMorePages, so the output is
' always a single page.
Imports System.Drawing.Printing

Public Class PrintResourceAllocation
    Private mPrintDocument As Printing.PrintDocument
    Private mResourceAllocation As ResourceAllocation
    Private mWidth As Single
    Private mHeight As Single

    Public Sub New()

    End Sub
    Public Sub Print(ByVal ResourceAllocation As ResourceAllocation, ByVal Printer As String)

        mResourceAllocation = ResourceAllocation

        mPrintDocument = New Printing.PrintDocument

        mPrintDocument.DocumentName = "Ressursallokering"

        ' An empty printer name leaves the PrintDocument on the system default printer.
        If Printer <> String.Empty Then
            mPrintDocument.PrinterSettings.PrinterName = Printer
        End If
        AddHandler mPrintDocument.PrintPage, AddressOf A4Printer_PrintPage

        AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
        ' Print runs synchronously and raises BeginPrint before PrintPage, which is the order the
        ' cached page size relies on.
        mPrintDocument.Print()

    End Sub

    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        ' PrintableArea is measured in hundredths of an inch, the same unit the printer Graphics
        ' uses by default for the fixed offsets below.
        mWidth = mPrintDocument.DefaultPageSettings.PrintableArea.Width
        mHeight = mPrintDocument.DefaultPageSettings.PrintableArea.Height

    End Sub

    Private Sub A4Printer_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim FontNormal As New Font("Arial", 10, FontStyle.Regular)
        Dim FontLarge As New Font("Arial", 16, FontStyle.Regular)
        Dim FontLargeBold As New Font("Arial", 16, FontStyle.Bold)

        Dim FontHuge As New Font("Arial", 36, FontStyle.Bold)
        Dim FormatCenter As New StringFormat
        FormatCenter.Alignment = StringAlignment.Center
        FormatCenter.FormatFlags = StringFormatFlags.NoWrap

        Dim FormatRight As New StringFormat
        FormatRight.Alignment = StringAlignment.Far
        FormatRight.FormatFlags = CType(0, StringFormatFlags)

        ' The title box spans the full printable width and is centred without wrapping, so a long
        ' resource name is clipped rather than wrapped.
        e.Graphics.DrawString(mResourceAllocation.Resource.Name, FontHuge, Brushes.Black, New RectangleF(0, 0, mWidth, FontHuge.GetHeight(e.Graphics)), FormatCenter)

        ' Rows start 100 units, about one inch, down the page, with labels at x 0 and values at x
        ' 150.
        Dim Top As Single = 100

        e.Graphics.DrawString("AllokeringsID", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(CStr(mResourceAllocation.ID), FontLarge, Brushes.Black, 150, Top)
        ' Only the first row gets an extra 10-unit gap; every later row advances by exactly one
        ' bold line height.
        Top += FontLargeBold.GetHeight(e.Graphics) + 10

        e.Graphics.DrawString("Prosjekt", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(mResourceAllocation.Project.Name, FontLarge, Brushes.Black, 150, Top)
        Top += FontLargeBold.GetHeight(e.Graphics)

        e.Graphics.DrawString("Kunde", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(mResourceAllocation.Customer.Name, FontLarge, Brushes.Black, 150, Top)
        Top += FontLargeBold.GetHeight(e.Graphics)

        e.Graphics.DrawString("Beskrivelse", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(mResourceAllocation.Description1, FontLarge, Brushes.Black, 150, Top)
        Top += FontLargeBold.GetHeight(e.Graphics)

        e.Graphics.DrawString("Beskrivelse2", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(mResourceAllocation.Description2, FontLarge, Brushes.Black, 150, Top)
        Top += FontLargeBold.GetHeight(e.Graphics)

        e.Graphics.DrawString("Status1", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(mResourceAllocation.ResourceAllocationStatus1.Name, FontLarge, Brushes.Black, 150, Top)
        Top += FontLargeBold.GetHeight(e.Graphics)

        e.Graphics.DrawString("Status2", FontLargeBold, Brushes.Black, 0, Top)
        e.Graphics.DrawString(mResourceAllocation.ResourceAllocationStatus2.Name, FontLarge, Brushes.Black, 150, Top)
        Top += FontLargeBold.GetHeight(e.Graphics)

        ' Each date is printed only when present, in the culture's short date pattern, so an
        ' absent date leaves no blank row.
        If mResourceAllocation.StartDateTime.HasValue Then
            e.Graphics.DrawString("Inndato", FontLargeBold, Brushes.Black, 0, Top)
            e.Graphics.DrawString(mResourceAllocation.StartDateTime.Value.ToString("d"), FontLarge, Brushes.Black, 150, Top)
            Top += FontLargeBold.GetHeight(e.Graphics)

        End If
        If mResourceAllocation.ReminderDateTime.HasValue Then
            e.Graphics.DrawString("Påminnelse", FontLargeBold, Brushes.Black, 0, Top)
            e.Graphics.DrawString(mResourceAllocation.ReminderDateTime.Value.ToString("d"), FontLarge, Brushes.Black, 150, Top)
            Top += FontLargeBold.GetHeight(e.Graphics)

        End If
        e.Graphics.DrawString("Info", FontLargeBold, Brushes.Black, 0, Top)

        ' Info may run to several lines. MeasureString, with the width capped at mWidth - 150,
        ' gives the wrapped height, so an 800-unit printable width leaves 650 units for the text.
        e.Graphics.DrawString(mResourceAllocation.Info, FontLarge, Brushes.Black, New RectangleF(150, Top, mWidth - 150, e.Graphics.MeasureString(mResourceAllocation.Info, FontLarge, CInt(mWidth - 150)).Height))
        Top += FontLargeBold.GetHeight(e.Graphics)

    End Sub

End Class
