' Prints an order's documents and supplies shared drawing helpers. The constructor first decides
' whether anything is printed. Cash orders are skipped when the setup forbids their documents,
' unless this is a preview. Other orders need either passed documents or a template that has
' documents. It then stores the setup, order and the customer's culture, and calls Print for each
' chosen document while a Status is shown. GetFont picks a preferred font or a fallback,
' DrawDescriptionBox draws a labelled frame with a lazily made shared font, and SetUpFonts builds
' the instance fonts once.
Imports System.Drawing.Printing
Imports System.Globalization
Imports JSWC
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports PELLANOR
Imports System.Drawing

Partial Public Class PrintOrderDocument
  ''' <summary>
  ''' Shared by every instance and created on the first DrawDescriptionBox call, so all description
  ''' labels use one font object.
  ''' </summary>
  Private Shared mDescBoxFont As Font
  Private StdFont As Font
  Private LneFont As Font
  Private ItlFont As Font
  Private BldFont As Font
  Private LrgFont As Font
  Private LrBFont As Font
  Private ExlFont As Font
  Private SmlFont As Font
  Private InfoFont As Font
  Private FrmFont As Font
  Private FrmBldFont As Font
  ''' <summary>
  ''' Only a default; the constructor replaces it with the culture of the customer's language before
  ''' anything is printed.
  ''' </summary>
  Private mCulture As CultureInfo = CultureInfo.GetCultureInfo("NB-no")

  Private mStatus As Status
  Private mOrder As Order
  Private mOrderLines As List(Of OrderLine)
  Private mOrderDocument As OrderDocument
  Private mSetup As Setup
  Private mSetupPrinting As SetupPrinting
  Private mSignature As Image
  Private mSignatureData As Byte()
  Private mCurrentLine As Integer
  Private mDocumentFooterPos As Integer
  Private mArticlePrinted As Boolean
  Private mPageCount As Integer

  Private WithEvents mPrintDocument As New Printing.PrintDocument
  Private mDeliveryInfo As Dictionary(Of Integer, DeliveryInfo)
  Private mSerialNoTextWidth As Single
  Private mArticleNoWidth As Single
  Private mArticleNoPos As Single
  Private mDescriptionWidth As Single
  Private mDescriptionPos As Single
  Private mCountWidth As Single
  Private mCountPos As Single
  Private mUnitWidth As Single
  Private mUnitPos As Single
  Private mPriceWidth As Single
  Private mPricePos As Single
  Private mPriceText As String
  Private mDiscountWidth As Single
  Private mDiscountPos As Single
  Private mAmountWidth As Single
  Private mAmountPos As Single
  Private mAmountText As String
  Private mExtraField As PropertyDescriptor
  Private mExtraFieldName As String
  Private mExtrafieldWidth As Single
  Private mExtrafieldPos As Single
  Private mGroupField As PropertyDescriptor
  Private mGroupFieldName As String
  Private mStandardLocationWidth As Single
  Private mOrderLinePosition As Integer
  Private mOrderLinePositionCounter As Integer
  Private mOrderDocPosition As Integer

  ' Sections of the A4 body (Bong_PrintPage of .3), of each order line there, and of the slip footer (.5), in print order.
  Private Enum OrderDocPositionsEnum
    OpIInfo
    OpIIntern
    OrderLines
    VoI
    DocText
    Barcode
    Signature
    StatusPrint
    Lastpos
  End Enum

  Private Enum OrderLinePositions
    OLGroupText
    OLMain
    OLDeliveryInfo
    OLEAN
    OLInfo
    OLIntern
    OLComponents
    OLLastpos
  End Enum

  Private Enum DIF
    Count = 1
    TotalAmount
    VatAmount
    Amount
    VatSpecification
    DocumentText
    Signature
    OrderIdCode
    StatusQR
    DifCount
  End Enum

  Private mDeliveredPos As Single
  Private mDeliveredWidth As Single
  Private mOrderedPos As Single
  Private mOrderedWidth As Single
  Private mRemainderPos As Single
  Private mRemainderWidth As Single

  Private mFonts As Dictionary(Of String, Font)
  Private mBrushes As Dictionary(Of Integer, Brush)

  Private mPrintedObjects As New Hashtable

  Public Sub New(Order As Order, Setup As Setup, Optional Documents() As OrderDocument = Nothing)
    Me.New(Order, Setup, False, Documents)
  End Sub

  ''' <summary>
  ''' A Nothing order returns before a Status is created, so nothing is printed and nothing needs
  ''' unloading. For cash orders, preview bypasses the setup's NoOrderdocumentsCashOrder switch.
  ''' </summary>
  Public Sub New(order As Order, setup As Setup, preview As Boolean, Optional documents() As OrderDocument = Nothing)
    If order Is Nothing Then Exit Sub

    If order.OrderType = OrderType.Cash Then
      If setup Is Nothing Then
        mSetup = New Setup
      Else
        mSetup = setup
      End If
      If mSetup.NoOrderdocumentsCashOrder AndAlso Not preview Then
        Exit Sub
      End If
    Else
      If documents Is Nothing Then
        ' Without passed documents, a template with ID 0 or an empty document list stops the
        ' constructor here.
        If order.OrderTemplate.ID = 0 OrElse order.OrderTemplate.OrderDocuments.Count = 0 Then
          Exit Sub
        End If
      Else
        If documents.Count = 0 Then
          Exit Sub
        End If
      End If

    End If
    If setup Is Nothing Then
      mSetup = New Setup
    Else
      mSetup = setup
    End If

    mStatus = New Status(String.Format(My.Resources.LocalizedPrintingStrings.PrintOrderDocument_New_PrintingOrderDocuments, order.ID))
    mOrder = order
    mCulture = RegionalInfo.GetCultureInfo(mOrder.Customer.Language)
    ' Passed documents are all printed, but template documents print only when marked
    ' DefaultDocument.
    If documents Is Nothing Then

      For Each doc In mOrder.OrderTemplate.OrderDocuments
        If doc.DefaultDocument Then
          Print(doc, preview)
        End If
      Next
    Else
      For Each doc In documents
        Print(doc, preview)
      Next
    End If

    ' Status is unloaded only after every Print call has returned.
    mStatus.Unload()
  End Sub

  Public Shared Function GetFont(fontName As String, emSize As Single, fontStyle As FontStyle, fallbackFont As String, FallbackEmSize As Single) As Font
    Dim font As Font = Nothing
    Try
      font = New Font(fontName, emSize, fontStyle)
    Catch ex As Exception
    End Try
    ' A Font built for a family that is not installed comes back under a substitute name, so the
    ' name comparison catches that case as well as a constructor failure.
    If font Is Nothing OrElse font.Name <> fontName Then
      Try
        font = New Font(fallbackFont, FallbackEmSize, fontStyle)
      Catch ex As Exception
        ' This last resort uses the generic sans serif family at the fallback size and drops the
        ' requested style.
        font = New Font(New FontFamily(Global.System.Drawing.Text.GenericFontFamilies.SansSerif), FallbackEmSize)
      End Try
    End If
    Return font
  End Function

  ''' <summary>
  ''' Returns the label height plus 0.5, which callers can use to offset content below the label.
  ''' </summary>
  Public Shared Function DrawDescriptionBox(g As Graphics, description As String, r As RectangleF, Optional brush As Brush = Nothing, Optional x As Single = 0, Optional width As Single = 0) As Single
    If mDescBoxFont Is Nothing Then
      mDescBoxFont = GetFont("Calibri", 7, FontStyle.Regular, "Arial", 6)
    End If
    Dim s As SizeF = g.MeasureString(description, mDescBoxFont)
    ' The background fill runs from x across the given width and covers the box height plus the
    ' full label height.
    If brush IsNot Nothing AndAlso width > 0 Then
      g.FillRectangle(brush, x, r.Top, width, r.Height + s.Height + 0.5F)
    End If
    ' The frame widens to fit a long label. For example, a label measuring 30 by 10 in a box 35
    ' wide gives 30 + 10 = 40 > 35, so the frame is 40 wide. Both branches start half a label
    ' height below r.Top, so the label straddles the top edge.
    If s.Width + s.Height > r.Width Then
      g.DrawRectangle(Pens.Black, r.Left, r.Top + s.Height / 2, s.Width + s.Height, r.Height + s.Height / 2)
    Else
      g.DrawRectangle(Pens.Black, r.Left, r.Top + s.Height / 2, r.Width, r.Height + s.Height / 2)
    End If
    ' Painting the label area masks the frame line under the text. It is indented by half the
    ' label height and uses white when no brush is given.
    g.FillRectangle(If(brush, Brushes.White), r.Left + s.Height / 2, r.Top, s.Width, s.Height)
    g.DrawString(description, mDescBoxFont, Brushes.Black, r.Left + s.Height / 2, r.Top)

    Return s.Height + 0.5
  End Function
  Public Shared Event SendSMS As EventHandler(Of SendSMSEventArgs)
  Public Shared Event GetSignature As EventHandler(Of AskSignatureEventArgs)

  Private Sub SetUpFonts()
    ' StdFont acts as the guard, so repeated calls keep the fonts that were first created.
    If StdFont Is Nothing Then
      StdFont = GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
      BldFont = GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)
      LrgFont = GetFont("Calibri", 13, FontStyle.Regular, "Arial", 13)
      LrBFont = GetFont("Calibri", 13, FontStyle.Bold, "Arial", 13)
      ExlFont = GetFont("Calibri", 15, FontStyle.Bold, "Arial", 15)
      SmlFont = GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
      FrmFont = GetFont("Calibri", 7.5, FontStyle.Regular, "Arial", 6.5)
      FrmBldFont = GetFont("Calibri", 7.5, FontStyle.Bold, "Arial", 6.5)
    End If
  End Sub
End Class
