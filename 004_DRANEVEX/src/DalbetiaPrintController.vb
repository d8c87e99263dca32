' Records each printed page into an EMF+ metafile instead of sending it to a printer, and collects
' the pages for later viewing. OnStartPrint takes a screen device context that every page's
' metafile is created against, and OnEndPrint releases it. The calls must therefore follow the
' PrintController order: start print, then start and end page for each page, then end print.
' GetPreviewPageInfo returns the pages recorded so far.
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Drawing

Public Class DalbetiaPrintController
	Inherits PrintController

	Dim pages As New List(Of PreviewPageInfo)
	Dim osbg As Graphics
	Dim hdc As IntPtr

	Public Overrides ReadOnly Property IsPreview As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides Sub OnStartPrint(document As Printing.PrintDocument, e As PrintEventArgs)
		osbg = Graphics.FromHwndInternal(IntPtr.Zero)
		hdc = osbg.GetHdc()
	End Sub

	Dim graphicsFromImage As Graphics
	Public Overrides Function OnStartPage(document As Printing.PrintDocument, e As PrintPageEventArgs) As Graphics

		' Page bounds arrive in hundredths of an inch, and the metafile rectangle is built from
		' hundredths of a millimetre, while PreviewPageInfo keeps the original size.
		Dim pb As System.Drawing.Size = e.PageBounds.Size, bounds As System.Drawing.Size = PrinterUnitConvert.Convert(pb, PrinterUnit.Display, PrinterUnit.HundredthsOfAMillimeter)

		Dim metafile As New Metafile(hdc, New Rectangle(0, 0, bounds.Width, bounds.Height), MetafileFrameUnit.Millimeter, EmfType.EmfPlusOnly)

		Dim pageInfo As New PreviewPageInfo(metafile, pb)
		pages.Add(pageInfo)

		graphicsFromImage = Graphics.FromImage(metafile)
		Dim header = metafile.GetMetafileHeader()

		' Compensate for Graphics.FromImage (bounds) DpiX/Y being 100% ' (does not honor printer resolution)
		graphicsFromImage.ScaleTransform(header.DpiX, header.DpiY)
		graphicsFromImage.PageUnit = GraphicsUnit.Display

		' Account for bounds physical printer offset.
		graphicsFromImage.SetClip(New RectangleF(0F, 0F, bounds.Width, bounds.Height))

		If graphicsFromImage IsNot Nothing Then
			If document.OriginAtMargins Then
				' Shifts the drawing so that the page handler's origin lands at the top-left
				' margin.
				graphicsFromImage.TranslateTransform(document.DefaultPageSettings.Margins.Left, document.DefaultPageSettings.Margins.Top)
			End If
		End If

        graphicsFromImage.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        graphicsFromImage.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Return graphicsFromImage
	End Function

	Public Overrides Sub OnEndPage(document As Printing.PrintDocument, e As PrintPageEventArgs)
		' Disposing the page graphics ends its recording, and the metafile stays in the pages
		' list.
		graphicsFromImage.Dispose()
	End Sub

	Public Overrides Sub OnEndPrint(document As Printing.PrintDocument, e As PrintEventArgs)
		osbg.ReleaseHdc()
		osbg.Dispose()
	End Sub

	Public Function GetPreviewPageInfo() As PreviewPageInfo()
		Return pages.ToArray()
	End Function

End Class
