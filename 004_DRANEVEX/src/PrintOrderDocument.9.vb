' Decides whether an order should produce printed documents and, if so, prints each chosen
' document while a status display shows progress. Cash orders are gated by a setup flag that
' preview overrides. Other orders need either a non-empty document list or a template that has
' documents. The culture is switched to the customer's language before printing. Shared helpers
' build fonts with a fallback chain and draw labelled frames whose label height they return for
' layout.
Imports System.Drawing.Printing
Imports System.Xml.Serialization
Imports PELLANOR
Imports JSWC
Imports JSWC.DBUtils

Partial Public Class PrintOrderDocument
    ''' <summary>
    ''' Default culture, kept until the constructor replaces it with the customer's language.
    ''' </summary>
    Private mCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("NB-no")

#Region "Konstruktør"

    ''' <summary>
    ''' Non-preview shortcut, so the cash-order setting can suppress printing.
    ''' </summary>
    Public Sub New(ByVal Order As Order, ByVal Setup As Setup, Optional ByVal Documents As OrderDocument() = Nothing)
        Me.New(Order, Setup, False, Documents)
    End Sub

    ''' <summary>
    ''' Returns without printing or storing the order when the order is Nothing or there is nothing
    ''' to print. For a non-cash order, documents = Nothing means the template's default documents,
    ''' and an empty array means print nothing.
    ''' </summary>
    Public Sub New(ByVal order As Order, ByVal setup As Setup, ByVal preview As Boolean, Optional ByVal documents As OrderDocument() = Nothing)
        If Not order Is Nothing Then
            If order.OrderType = OrderType.Cash Then
                If setup Is Nothing Then
                    mSetup = New DRANEVEX.Setup()
                Else
                    mSetup = setup
                End If
                ' Preview overrides NoOrderdocumentsCashOrder, so a cash order can still be
                ' previewed.
                If mSetup.NoOrderdocumentsCashOrder AndAlso Not preview Then Exit Sub
            Else

                If documents Is Nothing Then
                    ' Template ID 0 counts as no template, checked before its document list is
                    ' read.
                    If order.OrderTemplate.ID = 0 Then Exit Sub
                    If order.OrderTemplate.OrderDocuments.Count = 0 Then Exit Sub
                Else
                    If documents.Count = 0 Then Exit Sub
                End If

            End If

            ' Non-cash orders reach here without the earlier setup assignment.
            If setup Is Nothing Then
                mSetup = New DRANEVEX.Setup()
            Else
                mSetup = setup
            End If
            mStatus = New JSWC.Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, order.ID))
            mOrder = order
            ' Set after mOrder and before any Print call, so every document is formatted for the
            ' customer.
            mCulture = RegionalInfo.GetCultureInfo(mOrder.Customer.Language)
            If documents Is Nothing Then
                For Each document In mOrder.OrderTemplate.OrderDocuments
                    ' From the template only default documents print; an explicit list prints
                    ' every entry.
                    If document.DefaultDocument Then Print(document, preview)
                Next
            Else
                For Each document In documents
                    Print(document, preview)
                Next
            End If
            mStatus.Unload()
        End If
    End Sub

#End Region

#Region "Dokumenter"

    ''' <summary>
    ''' GDI+ silently substitutes another family for a missing font name, so a name mismatch also
    ''' triggers the fallback. The last resort is generic sans-serif at the fallback size, without
    ''' the requested style.
    ''' </summary>
    Public Shared Function GetFont(ByVal fontName As String, ByVal emSize As Single, ByVal fontStyle As FontStyle, ByVal fallbackFont As String, ByVal FallbackEmSize As Single) As Font
        Dim lFont As Font
        lFont = Nothing
        Try
            lFont = New Font(fontName, emSize, fontStyle)
        Catch ex As Exception
        End Try
        If lFont Is Nothing OrElse lFont.Name <> fontName Then
            Try
                lFont = New Font(fallbackFont, FallbackEmSize, fontStyle)
            Catch ex As Exception
                lFont = New Font(New FontFamily(Drawing.Text.GenericFontFamilies.SansSerif), FallbackEmSize)
            End Try
        End If
        GetFont = lFont

    End Function

    Public Shared Function DrawDescriptionBox(ByVal g As Graphics, ByVal description As String, ByVal r As RectangleF, Optional ByVal brush As Brush = Nothing, Optional ByVal x As Single = 0, Optional ByVal width As Single = 0) As Single
        ' Created once and kept in a shared field for all later calls.
        If mDescBoxFont Is Nothing Then
            mDescBoxFont = PrintOrderDocument.GetFont("Calibri", 7, FontStyle.Regular, "Arial", 6)
        End If
        Dim lSize As SizeF
        lSize = g.MeasureString(description, mDescBoxFont)
        If brush IsNot Nothing Then
            ' Fills only when a brush and a positive width are both given.
            If width > 0 Then g.FillRectangle(brush, x, r.Top, width, r.Height + lSize.Height + 0.5F)
        End If
        ' If the label plus half a label height of margin on each side is wider than r, the frame
        ' widens to fit the label.
        If lSize.Width + lSize.Height > r.Width Then
            ' The frame starts half a label height below r.Top, so the label straddles the top
            ' border.
            g.DrawRectangle(Pens.Black, r.Left, r.Top + lSize.Height / 2, lSize.Width + lSize.Height, r.Height + lSize.Height / 2)
        Else
            g.DrawRectangle(Pens.Black, r.Left, r.Top + lSize.Height / 2, r.Width, r.Height + lSize.Height / 2)
        End If
        ' Blanks the border behind the label, in white when no brush is given.
        g.FillRectangle(If(brush, Brushes.White), r.Left + lSize.Height / 2, r.Top, lSize.Width, lSize.Height)
        g.DrawString(description, mDescBoxFont, Brushes.Black, r.Left + lSize.Height / 2, r.Top)
        Return lSize.Height + 0.5
    End Function




    Private Sub SetUpFonts()
        ' Only StdFont is checked, so all the fonts are created together on the first call.
        If StdFont Is Nothing Then
            StdFont = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
            'LneFont kan virke overflødig, den ble lagt til mens layouten var under konstruksjon.
            BldFont = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
            LrgFont = PrintOrderDocument.GetFont("Calibri", 13, FontStyle.Regular, "Arial", 13)
            LrBFont = PrintOrderDocument.GetFont("Calibri", 13, FontStyle.Bold, "Arial", 13)
            ExlFont = PrintOrderDocument.GetFont("Calibri", 15, FontStyle.Bold, "Arial", 15)
            SmlFont = PrintOrderDocument.GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
            FrmFont = PrintOrderDocument.GetFont("Calibri", 7.5F, FontStyle.Regular, "Arial", 6.5F)
            FrmBldFont = PrintOrderDocument.GetFont("Calibri", 7.5F, FontStyle.Bold, "Arial", 6.5F)
        End If
    End Sub

    Private mPrintedObjects As New Collections.Hashtable

#End Region

End Class
