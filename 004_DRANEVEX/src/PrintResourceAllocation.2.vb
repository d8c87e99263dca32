' Prints one resource allocation as a single page: a centred resource-name heading followed by
' label and value rows. Print stores the allocation in a field, attaches the BeginPrint and
' PrintPage handlers to a new PrintDocument and starts printing. BeginPrint captures the printable
' width before PrintPage draws, and the layout depends on that order. PrintPage never sets
' HasMorePages, so the output is always one page.
Imports System.Drawing.Printing
Imports System.Drawing
Imports PELLANOR

Public Class PrintResourceAllocation
  ''' <summary>
  ''' These fields are shared between Print and the event handlers, because the handlers receive
  ''' only a sender and event arguments.
  ''' </summary>
  Dim mPrintDocument As PrintDocument
  Dim mResourceAllocation As ResourceAllocation
  Dim mWidth As Single
  Dim mHeight As Single


  Public Sub Print(ByVal ResourceAllocation As ResourceAllocation, ByVal Printer As String)
    mResourceAllocation = ResourceAllocation

    mPrintDocument = New PrintDocument
    mPrintDocument.DocumentName = "Ressursallokering"
    ' An empty Printer argument leaves the default printer in the settings.
    If Printer <> String.Empty Then
      mPrintDocument.PrinterSettings.PrinterName = Printer
    End If

    AddHandler mPrintDocument.PrintPage, AddressOf A4Printer_PrintPage
    AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint

    'Skriver ut dokumentet
    mPrintDocument.Print()
  End Sub

  ''' <summary>
  ''' This runs when printing starts, before any page is drawn, so mWidth is set by the time the
  ''' title rectangle and the info column are sized.
  ''' </summary>
  Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
    mWidth = mPrintDocument.DefaultPageSettings.PrintableArea.Width
    mHeight = mPrintDocument.DefaultPageSettings.PrintableArea.Height
  End Sub

  Private Sub A4Printer_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    Dim tf As Font = New Font("Arial", 10)
    Dim f As Font = New Font("Arial", 16)
    Dim bf As Font = New Font("Arial", 16, FontStyle.Bold)
    Dim ft As Font = New Font("Arial", 36, FontStyle.Bold)

    'Definer 2 StringFormat objekter
    Dim cnt As New StringFormat()
    cnt.Alignment = StringAlignment.Center
    cnt.FormatFlags = StringFormatFlags.NoWrap

    Dim rgt As New StringFormat()
    rgt.Alignment = StringAlignment.Far
    rgt.FormatFlags = 0

    'Skriv ut ressursnavn
    e.Graphics.DrawString(mResourceAllocation.Resource.Name, ft, Brushes.Black, New RectangleF(0, 0, mWidth, ft.GetHeight(e.Graphics)), cnt)

    'Skriver ut data
    Dim Y As Single = 100

    ' Each row draws a bold label at x=0 and its value at x=150, then moves Y down by one bold
    ' line height. Only the first row adds 10 more, so with a bold height h the second row starts
    ' at 100 + h + 10.
    e.Graphics.DrawString("AllokeringsID", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.ID, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics) + 10

    e.Graphics.DrawString("Prosjekt", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.Project.Name, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics)

    e.Graphics.DrawString("Kunde", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.Customer.Name, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics)

    e.Graphics.DrawString("Beskrivelse", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.Description1, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics)

    e.Graphics.DrawString("Beskrivelse2", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.Description2, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics)

    e.Graphics.DrawString("Status1", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.ResourceAllocationStatus1.Name, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics)

    e.Graphics.DrawString("Status2", bf, Brushes.Black, 0, Y)
    e.Graphics.DrawString(mResourceAllocation.ResourceAllocationStatus2.Name, f, Brushes.Black, 150, Y)
    Y += bf.GetHeight(e.Graphics)


    ' A missing date skips its whole row, and the rows after it move up by one line. ToString("d")
    ' gives the current culture's short date.
    If mResourceAllocation.StartDateTime IsNot Nothing Then
      e.Graphics.DrawString("Inndato", bf, Brushes.Black, 0, Y)
      e.Graphics.DrawString(mResourceAllocation.StartDateTime.Value.ToString("d"), f, Brushes.Black, 150, Y)
      Y += bf.GetHeight(e.Graphics)
    End If

    If mResourceAllocation.ReminderDateTime IsNot Nothing Then
      e.Graphics.DrawString("Påminnelse", bf, Brushes.Black, 0, Y)
      e.Graphics.DrawString(mResourceAllocation.ReminderDateTime.Value.ToString("d"), f, Brushes.Black, 150, Y)
      Y += bf.GetHeight(e.Graphics)
    End If

    e.Graphics.DrawString("Info", bf, Brushes.Black, 0, Y)
    ' Info is drawn into a box 150 in from the left and mWidth − 150 wide, with its height
    ' measured at that width so that long text wraps. For example, with mWidth 800 the box is 650
    ' wide.
    e.Graphics.DrawString(mResourceAllocation.Info, f, Brushes.Black, New RectangleF(150, Y, mWidth - 150, e.Graphics.MeasureString(mResourceAllocation.Info, f, CInt(mWidth - 150)).Height))
    Y += bf.GetHeight(e.Graphics)

  End Sub

End Class
