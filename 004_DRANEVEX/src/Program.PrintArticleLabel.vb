' Prints article labels through a Windows Forms PrintDocument in one of two modes: one layout per
' page, with the printer making the copies, or many labels per sheet in a grid. PrintLabels checks
' the printer, sets the paper, caches fonts and brushes, then prints or shows a preview.
' BeginPrint, then PrintPage or PrintMultiPage with HasMorePages, move a cursor of label,
' size/colour and copy that these methods share. DrawFields works through each layout field in
' order against the current article, a table of variables and answers the user gives, and draws
' text, shapes, images or barcodes. MakeLabelLayout builds the stock layouts.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports PELLANOR
Imports System.Drawing
Imports System.Web
Imports System.Windows.Forms

''' <summary>
''' Holds all print state between the PrintDocument events (cursor, caches, variables), so each
''' PrintLabels call overwrites the state of the one before. Dispose releases the cached GDI objects
''' and clears the label list.
''' </summary>
Public Class PrintArticleLabel
  Implements IDisposable

  Private mPrintDocument As PrintDocument
  Private mBarCodeType As BarCodeType
  Private mNetPrice As Boolean
  Private mFirmName As String
  ''' <summary>
  ''' Index into mArticleLabels of the label being drawn. PrintLabels sets it in single-page mode,
  ''' BeginPrint resets it in multi-page mode, and HasMorePages moves it forward.
  ''' </summary>
  Private mCurrentLabel As Integer
  ''' <summary>
  ''' Index into the article's SizeColors, used only when a label prints every size/colour.
  ''' DrawFields passes it to the size-aware getters.
  ''' </summary>
  Private mCurrentSize As Integer
  ''' <summary>
  ''' Number of copies of the current label printed so far in multi-page mode. It returns to 0
  ''' whenever the size or the label moves on.
  ''' </summary>
  Private mCurrentCopy As Integer
  ''' <summary>
  ''' True when every label copy becomes its own page or grid cell in one print pass. It comes from
  ''' the layout, but PrintLabels also forces it on for printers that cannot print copies.
  ''' </summary>
  Private mMultiPage As Boolean
  Private mArticleLabels As SmartList(Of ArticleLabel)
  Private mSetup As Setup
  Private mWidth, mHeight, mGapX, mGapY, mMarginX, mMarginY As Single
  Private mCountX, mCountY As Integer
  Private mPrintableArea As RectangleF
  Private mStdFont As Font
  Private mMedFont As Font
  Private mExLrgFont As Font
  Private mLrgFont As Font
  Private mRight As StringFormat
  Private mLabelLayout As LabelLayout
  ''' <summary>
  ''' Fonts used by text fields, keyed "FontName.Size.Style" (style as an integer). DrawFields
  ''' builds the same key, so the two key formats must stay identical.
  ''' </summary>
  Private mFonts As Dictionary(Of String, Font)
  ''' <summary>
  ''' Solid brushes keyed by the colour's ARGB value, so fields that share a colour share one brush.
  ''' </summary>
  Private mBrushes As Dictionary(Of Integer, Brush)
  ''' <summary>
  ''' A single StringFormat that DrawFields reuses and reconfigures for each text field.
  ''' </summary>
  Private mStringAlignment As New StringFormat
  ''' <summary>
  ''' Property descriptors of Article, looked up once per instance. CheckRule and DrawFields find
  ''' plain field names here, ignoring case.
  ''' </summary>
  Private mProperties As PropertyDescriptorCollection
  ''' <summary>
  ''' Variables that layout fields can read with "%name". Each maps a name to its type and value.
  ''' "Now" is always seeded by PrintLabels, and prompt fields add entries while labels are drawn.
  ''' </summary>
  Private Vars As New Dictionary(Of String, KeyValuePair(Of Type, Object))

  Public Property ArticleLabels As SmartList(Of ArticleLabel)
    Get
      ' Created on first read so callers can add labels straight away. PrintLabels reads the field
      ' itself, so a label list that was never created or was set to Nothing prints nothing.
      If mArticleLabels Is Nothing Then
        mArticleLabels = New SmartList(Of ArticleLabel)
      End If
      Return mArticleLabels
    End Get
    Set(value As SmartList(Of ArticleLabel))
      mArticleLabels = value
    End Set
  End Property


  ''' <summary>
  ''' Does nothing unless a layout is given and at least one label exists. An invalid printer throws
  ''' WarningException. Preview opens a PrintPreviewDialog instead of printing. DoNotResetVars keeps
  ''' earlier prompt answers across calls. doNotShowStatusDialog swaps in a controller that prints
  ''' without the progress window.
  ''' </summary>
  Public Sub PrintLabels(Printer As String, LabelLayout As LabelLayout, Preview As Boolean, Optional DoNotResetVars As Boolean = False, Optional doNotShowStatusDialog As Boolean = False)
    If Not LabelLayout Is Nothing AndAlso Not mArticleLabels Is Nothing AndAlso mArticleLabels.Count > 0 Then
      ' A new document per call, so the event handlers attached below never pile up on an old
      ' document.
      mPrintDocument = New PrintDocument
      If doNotShowStatusDialog Then mPrintDocument.PrintController = New StandardPrintController
      ' An empty name leaves the document on the system default printer.
      If Printer <> String.Empty Then
        mPrintDocument.PrinterSettings.PrinterName = Printer
      End If
      If Not mPrintDocument.PrinterSettings.IsValid Then
        Throw New WarningException("Ugyldig skriver")
      End If
      If mProperties Is Nothing Then
        mProperties = ObjectBase.GetItemProperties(GetType(Article))
      End If
      If mSetup Is Nothing Then
        mSetup = New Setup
      End If
      mLabelLayout = LabelLayout
      mMultiPage = LabelLayout.MultiPage
      ' Multi-page layouts draw a grid of labels per sheet. Other layouts draw one label per page
      ' at offset 0,0.
      If LabelLayout.MultiPage Then
        AddHandler mPrintDocument.PrintPage, AddressOf PrintMultiPage
      Else
        AddHandler mPrintDocument.PrintPage, AddressOf PrintPage
      End If
      AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
      mPrintDocument.DocumentName = LabelLayout.Name
      ' Layout sizes are millimetres; dividing by 0.254 gives hundredths of an inch, the unit
      ' PaperSize expects. A 40 × 27 layout becomes 157.48 × 106.30, which converts to a 157 × 106
      ' paper size.
      Dim Paper As New PaperSize("Custom", LabelLayout.Width / 0.254, LabelLayout.Height / 0.254)
      mPrintDocument.DefaultPageSettings.PaperSize = Paper
      mPrintDocument.DefaultPageSettings.Landscape = LabelLayout.Landscape
      mFonts = New Dictionary(Of String, Font)
      mBrushes = New Dictionary(Of Integer, Brush)
      ' Builds the caches once per job so DrawFields only looks them up. A brush is made for every
      ' field, including lines and rectangles, because fills draw with it.
      For Each lf In LabelLayout.LabelLayoutFields
        ' Font names starting with "#" mark barcodes or the "#More" text joining, so no Font
        ' object is made for them.
        If Not lf.FontName.StartsWith("#") Then
          If Not mFonts.ContainsKey(lf.FontName & "." & lf.Size & "." & CInt(lf.FontStyle)) Then
            mFonts.Add(lf.FontName & "." & lf.Size & "." & CInt(lf.FontStyle), New Font(lf.FontName, lf.Size, lf.FontStyle))
          End If
        End If
        If Not mBrushes.ContainsKey(lf.Color.ToArgb) Then
          mBrushes.Add(lf.Color.ToArgb, New SolidBrush(lf.Color))
        End If
      Next
      ' A printer that cannot make two or more copies gets every copy as its own page. If the
      ' layout is not multi-page, PrintPage stays the handler, and HasMorePages then produces one
      ' page per copy.
      If mPrintDocument.PrinterSettings.MaximumCopies < 2 Then
        mMultiPage = True
      End If
      ' A fresh table holds only "Now". When the table is kept, only "Now" is refreshed and
      ' earlier prompt answers survive, so prompts named with a leading "?" are not asked again.
      If Not DoNotResetVars Then
        Vars = New Dictionary(Of String, KeyValuePair(Of Type, Object))
        Vars.Add("Now", New KeyValuePair(Of Type, Object)(GetType(Date), Now))
      Else
        Vars("Now") = New KeyValuePair(Of Type, Object)(GetType(Date), Now)
      End If
      ' In multi-page mode one document run covers every label, copy and size; BeginPrint and
      ' HasMorePages drive the cursor.
      If mMultiPage Then
        If Preview Then
          ' Rendering the preview fires BeginPrint and the page events, so the cursor is reset and
          ' walked just as in a real print.
          Using d As New PrintPreviewDialog
            d.Width = 800
            d.Height = My.Computer.Screen.WorkingArea.Height - 150
            d.Name = LabelLayout.Name
            d.UseAntiAlias = True
            d.Document = mPrintDocument
            d.ShowDialog()
          End Using
        Else
          mPrintDocument.Print()
        End If
      Else
        ' Single-page mode: one print job per label, or per size/colour, each drawing one page
        ' that the printer repeats Copies times. BeginPrint does not reset the cursor in this
        ' mode, so it reads mCurrentLabel and mCurrentSize as set here.
        mCurrentLabel = 0
        While mCurrentLabel < mArticleLabels.Count
          ' Labels with a zero count are skipped and never start a job.
          If mArticleLabels(mCurrentLabel).Count > 0 Then
            mCurrentSize = 0
            ' The label count becomes the printer copy count. CShort throws OverflowException for
            ' counts above 32767.
            mPrintDocument.PrinterSettings.Copies = CShort(mArticleLabels(mCurrentLabel).Count)
            ' With PrintSizeColor.All there is one job per size/colour of the article, in
            ' SizeColors order; DrawFields reads mCurrentSize for "#Size", "#Color", "#EanNo" and
            ' similar fields. Other labels print once with mCurrentSize left at 0.
            If mArticleLabels(mCurrentLabel).PrintSizeColor = PrintSizeColor.All Then
              While mCurrentSize < mArticleLabels(mCurrentLabel).Article.SizeColors.Count
                If Preview Then
                  Using d As New PrintPreviewDialog
                    d.Width = 800
                    d.Height = My.Computer.Screen.WorkingArea.Height - 150
                    d.Name = LabelLayout.Name
                    d.UseAntiAlias = True
                    d.Document = mPrintDocument
                    d.ShowDialog()
                  End Using
                Else
                  mPrintDocument.Print()
                End If
                mCurrentSize += 1
              End While
            Else
              If Preview Then
                Using d As New PrintPreviewDialog
                  d.Width = 800
                  d.Height = My.Computer.Screen.WorkingArea.Height - 150
                  d.Name = LabelLayout.Name
                  d.UseAntiAlias = True
                  d.Document = mPrintDocument
                  d.ShowDialog()
                End Using
              Else
                mPrintDocument.Print()
              End If
            End If
          End If
          mCurrentLabel += 1
        End While
      End If
    End If
  End Sub

  ''' <summary>
  ''' Runs at the start of each document run. In multi-page mode it resets the whole cursor. In both
  ''' modes it moves past labels whose count is 0, and cancels the run when none is left.
  ''' </summary>
  Private Sub BeginPrint(sender As Object, e As PrintEventArgs)
    If mMultiPage Then
      ' Only real printing gets zero margins with the origin at the margins, so field offsets are
      ' measured from the paper corner. Preview keeps the default page margins.
      If Not mPrintDocument.PrintController.IsPreview Then
        mPrintDocument.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
        mPrintDocument.OriginAtMargins = True
      End If
      mCurrentLabel = 0
      mCurrentSize = 0
      mCurrentCopy = 0
    End If
    ' Moves forward over labels with nothing to print so the first page drawn belongs to a label
    ' with a count above 0.
    While mCurrentLabel < mArticleLabels.Count AndAlso Not (mArticleLabels(mCurrentLabel).Count > 0)
      mCurrentLabel += 1
    End While
    If mCurrentLabel >= mArticleLabels.Count Then
      e.Cancel = True
    End If
  End Sub

  ''' <summary>
  ''' Decides whether a field is drawn. An empty RuleField1 means no rule, and so does any operator
  ''' other than the four handled here; both return True.
  ''' </summary>
  Private Function CheckRule(l As LabelLayoutField) As Boolean
    If l.RuleField1 <> String.Empty Then
      Dim Value1, value2
      ' Each operand is either "=literal", "%variable" (see GetVariable), or an Article property
      ' name looked up ignoring case. RuleField2 is read by index as well, so a rule needs both
      ' operands.
      If l.RuleField1(0) = "=" Then
        Value1 = l.RuleField1.Substring(1)
      ElseIf l.RuleField1(0) = "%" Then
        Value1 = GetVariable(l.RuleField1)
      Else
        Value1 = mProperties.Find(l.RuleField1, True).GetValue(mArticleLabels(mCurrentLabel).Article)
      End If
      If l.RuleField2(0) = "=" Then
        value2 = l.RuleField2.Substring(1)
      ElseIf l.RuleField2(0) = "%" Then
        value2 = GetVariable(l.RuleField2)
      Else
        value2 = mProperties.Find(l.RuleField2, True).GetValue(mArticleLabels(mCurrentLabel).Article)
      End If
      ' Operands are Objects, so VB compares them late-bound. Comparing a Decimal property with
      ' the literal "0" converts the string to a number: AlternativePrice2 = 149 against "=0" with
      ' More gives 149 > 0, True. Two strings compare as text.
      Select Case l.RuleOperator
        Case RuleOperator.Equals
          If Value1 = value2 Then
            Return True
          Else
            Return False
          End If
        Case RuleOperator.NotEquals
          If Value1 = value2 Then
            Return False
          Else
            Return True
          End If
        Case RuleOperator.Less
          If Value1 < value2 Then
            Return True
          Else
            Return False
          End If
        Case RuleOperator.More
          If Value1 > value2 Then
            Return True
          Else
            Return False
          End If
      End Select
    End If
    Return True
  End Function

  ''' <summary>
  ''' Resolves "%name" optionally followed by "+" or "-" and an offset such as "%Now+3d". The offset
  ''' is a number or "%othervar" plus a unit letter. Date arithmetic applies only when the named
  ''' variable holds a Date. An unknown name returns Nothing.
  ''' </summary>
  Private Function GetVariable(field As String) As Object
    Dim a As String()
    Dim multi As Integer
    ' "+" is checked before "-", and multi stays 0 when neither appears. So "%Now" alone skips the
    ' date arithmetic and returns the stored value.
    If field.Contains("+") Then
      a = field.Split("+"c)
      multi = 1
    ElseIf field.Contains("-") Then
      a = field.Split("-"c)
      multi = -1
    Else
      a = {field}
    End If
    ' a(0) still carries its "%"; Substring(1) gives the table key, so "%Now+3d" looks up "Now".
    If Vars.ContainsKey(a(0).Substring(1)) Then
      If Vars(a(0).Substring(1)).Key Is GetType(Date) AndAlso multi <> 0 Then
        Dim count As Decimal
        ' "%dagerd" means: the offset is the variable named between the "%" and the last character
        ' ("dager"), and the unit is that last character. The stored value is taken as the count.
        If a(1).StartsWith("%") AndAlso Vars.ContainsKey(a(1).Substring(1, a(1).Length - 2)) Then
          count = Vars(a(1).Substring(1, a(1).Length - 2)).Value
        Else
          ' A numeric offset drops the unit letter before parsing: "3d" gives 3. If parsing fails,
          ' count stays 0.
          Decimal.TryParse(a(1).Substring(0, a(1).Length - 1), count)
        End If
        ' A zero count, including one from a failed parse, falls through and returns the variable
        ' unchanged.
        If count <> 0 Then
          Dim d As Date = CDate(Vars(a(0).Substring(1)).Value)
          ' The unit letter is case-sensitive where it matters: "m" adds minutes and "M" adds
          ' months; "H"/"h" are hours, "Y"/"y" years, "W"/"w" working days, and only lowercase "d"
          ' is days.
          Select Case a(1)(a(1).Length - 1)
            Case "H"c, "h"c
              Return d.AddHours(count * multi)
            Case "m"c
              Return d.AddMinutes(count * multi)
            Case "M"c
              Return d.AddMonths(count * multi)
            Case "Y"c, "y"c
              Return d.AddYears(count * multi)
            ' Working days step one calendar day at a time and jump over weekends. Friday plus 1W
            ' lands on Saturday and moves on 2 days to Monday. Monday minus 1W lands on Sunday and
            ' moves back 2 days to Friday.
            Case "W"c, "w"c
              If multi = 1 Then
                For i As Integer = 1 To count
                  d = d.AddDays(1)
                  If d.DayOfWeek = DayOfWeek.Saturday Then
                    d = d.AddDays(2)
                  ElseIf d.DayOfWeek = DayOfWeek.Sunday Then
                    d = d.AddDays(1)
                  End If
                Next
              Else
                For i As Integer = 1 To count
                  d = d.AddDays(-1)
                  If d.DayOfWeek = DayOfWeek.Saturday Then
                    d = d.AddDays(-1)
                  ElseIf d.DayOfWeek = DayOfWeek.Sunday Then
                    d = d.AddDays(-2)
                  End If
                Next
              End If
              Return d
            Case "d"c
              Return d.AddDays(count * multi)
            ' An unrecognised unit letter returns the variable without any offset.
            Case Else
              Return Vars(a(0).Substring(1)).Value
          End Select
        End If
      End If
      Return Vars(a(0).Substring(1)).Value
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Reads property p from o's type, ignoring case, and converts the result to t with
  ''' Convert.ChangeType under the current culture. A property name that does not exist throws
  ''' ArgumentException, which the prompt-formula caller catches.
  ''' </summary>
  Private Function GetPropertyValue(p As String, o As IObjectBase, t As Type) As Object
    Dim pd As PropertyDescriptor = ObjectBase.GetItemProperties(o.GetType).Find(p, True)
    If pd IsNot Nothing Then
      Return Convert.ChangeType(pd.GetValue(o), t)
    Else
      Throw New ArgumentException(String.Format("Cannot find property {0}", p))
    End If
  End Function

  ''' <summary>
  ''' Resolves an operand of a prompt formula: "=constant", "%variable", "#ExternalData.prop" (the
  ''' label's extra info), "#Setup.prop" (mSetup), or otherwise an Article property. The prefix
  ''' lengths 14 and 7 are the lengths of the two prefixes.
  ''' </summary>
  Private Function GetFieldVariableOrConstant(value As String, a As ArticleLabel, t As Type) As Object
    If value.StartsWith("=") Then
      ' Invariant culture, so the constant "=2.5" means two and a half whatever the machine's
      ' decimal separator.
      Return Convert.ChangeType(value.Substring(1), t, Globalization.CultureInfo.InvariantCulture)
    ElseIf value.StartsWith("%") Then
      Return Convert.ChangeType(GetVariable(value), t, Globalization.CultureInfo.InvariantCulture)
    ElseIf value.ToLower.StartsWith("#externaldata.") Then
      Return GetPropertyValue(value.Substring(14), a.GetExtraInfo, t)
    ElseIf value.ToLower.StartsWith("#setup.") Then
      Return GetPropertyValue(value.Substring(7), mSetup, t)
    Else
      Return GetPropertyValue(value, a.Article, t)
    End If
  End Function

  ''' <summary>
  ''' Draws every field of the layout for the current label, offset by left/top millimetres (both 0
  ''' for single-page mode, a grid cell in multi-page mode). Fields are handled in list order: later
  ''' fields draw on top of earlier ones, and "#More" fields feed text into the next drawn field.
  ''' </summary>
  Private Sub DrawFields(e As PrintPageEventArgs, left As Single, top As Single)
    Dim Value As Object
    ' Text collected from "#More"/"#More+" fields. The next field that is drawn normally puts it
    ' in front of its own text, then clears it.
    Dim mMore As String = String.Empty

    For Each l In mLabelLayout.LabelLayoutFields
      If CheckRule(l) = True Then
        Value = Nothing
        ' Names after "#" match ignoring case. Shapes draw straight away and leave Value as
        ' Nothing, so nothing more is drawn for them. The other cases set Value, which is drawn
        ' below.
        If l.Field.StartsWith("#") Then ' Special instruction
          Select Case l.Field.Substring(1).ToLower
            ' These getters take mCurrentSize, so with PrintSizeColor.All each size/colour label
            ' shows its own description, colour, size, article number and barcode.
            Case "description" : Value = mArticleLabels(mCurrentLabel).GetDescription(mCurrentSize)
            Case "color" : Value = mArticleLabels(mCurrentLabel).GetColor(mCurrentSize)
            Case "size" : Value = mArticleLabels(mCurrentLabel).GetSize(mCurrentSize)
            Case "articleno" : Value = mArticleLabels(mCurrentLabel).GetArticleNo(mCurrentSize)
            ' Both price getters receive the shared net-price setting from Setup rather than a
            ' per-label choice.
            Case "alternativeprice2" : Value = mArticleLabels(mCurrentLabel).GetAlternativePrice2(Setup.SharedLabelsWithNetPrice)
            Case "eanno" : Value = mArticleLabels(mCurrentLabel).GetBarCode(mCurrentSize)
            Case "price" : Value = mArticleLabels(mCurrentLabel).GetPrice(Setup.SharedLabelsWithNetPrice)
            Case "count" : Value = mArticleLabels(mCurrentLabel).Count
            Case "now" : Value = Now
            ' A line from (Left,Top) to (Right,Bottom), with the field's Size as the pen width.
            ' The Top = Bottom line in Label54x70L is horizontal.
            Case "line" : e.Graphics.DrawLine(New Pen(l.Color, l.Size), (left + l.Left) / 0.254, (top + l.Top) / 0.254, (left + l.Right) / 0.254, (top + l.Bottom) / 0.254)
            ' Right/Bottom are absolute within the label, so width and height are their
            ' differences from Left/Top. The fill uses the cached brush of the field's colour.
            Case "fillrectangle" : e.Graphics.FillRectangle(mBrushes(l.Color.ToArgb), (left + l.Left) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top) / 0.254)
            Case "rectangle" : e.Graphics.DrawRectangle(New Pen(l.Color, l.Size), (left + l.Left) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top) / 0.254)
            ' Check digits are computed from the text collected so far in mMore. That text is then
            ' put in front of the digit when it is drawn, so the printout shows the number
            ' followed by its check digit.
            Case "mod10" : Value = PrintInvoice.CheckDigit10(mMore)
            Case "mod11" : Value = PrintInvoice.CheckDigit11(mMore)
            Case "mod10ean" : Value = Ean.CheckDigit(mMore)
            ' Falls back to a warning text when the web shop returns no URL, so the field prints
            ' words instead of a code.
            Case "webshopqr" : Dim qr As New PELLANOR.QrCode
              Dim url As String = WebShop.getArticleURL(mArticleLabels(mCurrentLabel).Article.ID)
              If String.IsNullOrWhiteSpace(url) Then
                Value = "Ugyldig URL"
              Else
                Dim bmp As Bitmap = qr.Encode(url, 1, 0)
                Dim dpi As Single = 21.166666F
                bmp.SetResolution(dpi, dpi)
                Value = bmp
              End If
            Case "articleqr"
              Dim qr As New QrCode
              ' Encodes a link whose query value is an encrypted, URL-encoded string of licence
              ' number, server/database name, both setup names and the article number, separated
              ' by tabs and a carriage return.
              Dim bmp As Bitmap = qr.Encode("http://labels.example/showarticle.aspx?code=" & HttpUtility.UrlEncode(Encrypting.Encrypt(Setup.SharedLicenceNo & ControlChars.Tab & Database.GetServerAndDbName & ControlChars.Tab & Setup.SharedName & ControlChars.Tab & Setup.SharedName2 & ControlChars.Cr & mArticleLabels(mCurrentLabel).ArticleNo, "ENCRYPTION_KEY")), 1, 0)
              Dim dpi As Single = 21.166666F
              bmp.SetResolution(dpi, dpi)
              Value = bmp
            Case Else
              ' "#ExternalData.OrderLinesAll.prop" joins prop across every line of the order,
              ' skipping blank values, with the field's Format as the separator. Lines with "A",
              ' "" and "B" and Format ", " give "A, B". The 28 skipped characters are that prefix.
              If l.Field.ToLower.StartsWith("#externaldata.orderlinesall.") Then
                ' The extra info may be an Order or a single OrderLine; for a line its parent
                ' order is used. Anything else prints empty.
                Dim o As Order = TryCast(mArticleLabels(mCurrentLabel).GetExtraInfo, Order)
                If o Is Nothing Then
                  Dim ol As OrderLine = TryCast(mArticleLabels(mCurrentLabel).GetExtraInfo, OrderLine)
                  If ol IsNot Nothing Then
                    o = ol.Order
                  End If
                End If
                If o IsNot Nothing Then
                  Dim lp As PropertyDescriptor = ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.Field.Substring(28), True)
                  If lp IsNot Nothing Then
                    Dim li As New List(Of String)
                    For Each ol In o.OrderLines
                      If Not String.IsNullOrWhiteSpace(lp.GetValue(ol)) Then
                        li.Add(CStr(lp.GetValue(ol)))
                      End If
                    Next
                    If li.Count > 0 Then
                      Value = Join(li.ToArray, l.Format)
                    Else
                      Value = String.Empty
                    End If
                  Else
                    Value = String.Empty
                  End If
                Else
                  Value = String.Empty
                End If
              ElseIf l.Field.ToLower.StartsWith("#externaldata.") Then
                ' Any other "#ExternalData." name reads that property from the label's extra info.
                ' A missing property or a Nothing value prints as empty text, which still takes
                ' part in "#More" joining.
                Dim pd As PropertyDescriptor = ObjectBase.GetItemProperties(mArticleLabels(mCurrentLabel).GetExtraInfo.GetType).Find(l.Field.Substring(14), True)
                If pd IsNot Nothing Then
                  Value = pd.GetValue(mArticleLabels(mCurrentLabel).GetExtraInfo)
                  If Value Is Nothing Then Value = String.Empty
                Else
                  Value = String.Empty
                End If
              ElseIf l.Field.ToLower.StartsWith("#setup.") Then
                ' "#Setup." reads from the instance's Setup object, for example the shop name
                ' printed in the coloured header bar of the stock layouts.
                Dim pd As PropertyDescriptor = ObjectBase.GetItemProperties(GetType(Setup)).Find(l.Field.Substring(7), True)
                If pd IsNot Nothing Then
                  Value = pd.GetValue(mSetup)
                  If Value Is Nothing Then Value = String.Empty
                Else
                  Value = String.Empty
                End If
              Else
                Value = String.Empty
              End If
          End Select
        ElseIf l.Field.StartsWith("=") Then
          ' "=text" prints the literal. "=" alone gives empty text, useful to output only what
          ' "#More" fields collected.
          Value = l.Field.Substring(1)
        ElseIf l.Field.StartsWith("?") Then
          ' Prompt fields look like "?type,name,prompt". They draw nothing and store the answer in
          ' Vars under name. "?date,=Now,Pakkedato:" asks for a date, proposes the current "Now",
          ' and stores the answer back as "Now". A field with no comma fails on a(1).
          Dim a As String() = l.Field.Split(","c)
          ' A name starting with "?" asks only once: if the variable already exists, for example
          ' kept through DoNotResetVars, the field is skipped.
          If a(1).StartsWith("?") Then
            a(1) = a(1).Substring(1)
            If Vars.ContainsKey(a(1)) Then
              Continue For
            End If
          End If
          ' Without a third part, a default prompt naming the variable is created.
          If a.Length < 3 Then
            ReDim Preserve a(2)
            a(2) = String.Format("Angi verdi for {0}", a(1))
          End If
          Dim wva As ValueWantedEventArgs
          ' The type keyword picks the value type and starting value. An unknown keyword asks for
          ' a string.
          Select Case a(0)
            Case "?date" : wva = New ValueWantedEventArgs(a(2), Now, GetType(Date), String.Empty)
            Case "?decimal" : wva = New ValueWantedEventArgs(a(2), 0, GetType(Decimal), String.Empty)
            Case "?integer" : wva = New ValueWantedEventArgs(a(2), 0, GetType(Integer), String.Empty)
            Case "?boolean" : wva = New ValueWantedEventArgs(a(2), False, GetType(Boolean), String.Empty)
            Case "?weight" : wva = New ValueWantedEventArgs(a(2), 0, GetType(Weight), String.Empty)
            Case Else : wva = New ValueWantedEventArgs(a(2), String.Empty, GetType(String), String.Empty)
          End Select
          ' "=name" proposes the variable's current value as the answer, when it exists.
          If a(1).StartsWith("=") Then
            a(1) = a(1).Substring(1)
            If Vars.ContainsKey(a(1)) Then
              wva.value = Vars(a(1)).Value
            End If
          End If
          ' "%name" computes the value instead of asking. The third part then holds a formula with
          ' one operator, checked in the order *, /, +, - and only the first two operands used.
          ' "%Now*=2" multiplies the Now variable by 2 as Decimals. Any exception, such as a
          ' missing property or a failed conversion, falls back to asking the user.
          If a(1).StartsWith("%") Then
            Try
              a(1) = a(1).Substring(1)
              If a(2).Contains("*") Then
                Dim aa As String() = a(2).Split("*"c)
                wva.value = GetFieldVariableOrConstant(aa(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) * GetFieldVariableOrConstant(aa(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
              ElseIf a(2).Contains("/") Then
                Dim aa As String() = a(2).Split("/"c)
                wva.value = GetFieldVariableOrConstant(aa(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) / GetFieldVariableOrConstant(aa(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
              ElseIf a(2).Contains("+") Then
                Dim aa As String() = a(2).Split("+"c)
                wva.value = GetFieldVariableOrConstant(aa(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) + GetFieldVariableOrConstant(aa(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
              ElseIf a(2).Contains("-") Then
                Dim aa As String() = a(2).Split("-"c)
                wva.value = GetFieldVariableOrConstant(aa(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) - GetFieldVariableOrConstant(aa(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
              Else
                ' With no operator, the single operand is converted to the prompt's own type
                ' rather than to Decimal.
                wva.value = GetFieldVariableOrConstant(a(2), mArticleLabels(mCurrentLabel), wva.ValueType)
              End If
            Catch ex As Exception
              UserInput.RaiseValueWanted(Me, wva)
            End Try
          Else
            UserInput.RaiseValueWanted(Me, wva)
          End If
          ' Stored with the prompt's type, so a "?date" answer lets GetVariable do date arithmetic
          ' on it. Prompts run each time the layout is drawn, so every label, and every preview
          ' render, asks again unless the name uses the "?" prefix.
          Vars(a(1)) = New KeyValuePair(Of Type, Object)(wva.ValueType, wva.value)
          Continue For
        ElseIf l.Field.StartsWith("%") Then
          ' "%var" fields print a variable, with any date offset applied. The stock ShelfLife
          ' layout prints "%Now+%dagerd": the packing date plus the number of days entered for
          ' "dager".
          Value = GetVariable(l.Field)
        Else
          ' Plain names are Article properties, found ignoring case. An unknown name leaves Value
          ' as Nothing, and the field draws nothing and adds nothing to mMore.
          Dim pd As PropertyDescriptor = mProperties.Find(l.Field, True)
          If pd IsNot Nothing Then
            Value = pd.GetValue(mArticleLabels(mCurrentLabel).Article)
          End If
        End If
        If Value IsNot Nothing Then
          If TypeOf Value Is Image Then
            ' Images are fitted into the field box keeping their aspect ratio and centred on the
            ' spare axis. A 100×100 image in a 20×10 mm box has ratio 1 < 2, so it is drawn 10 mm
            ' wide starting 5 mm in from Left.
            Dim scale As Single = Value.Width / Value.Height
            If scale < ((l.Right - l.Left) / (l.Bottom - l.Top)) Then
              Dim imgWid As Single = (l.Bottom - l.Top) * scale
              Dim space As Single = (l.Right - l.Left) - imgWid
              e.Graphics.DrawImage(CType(Value, Image), New RectangleF((left + l.Left + space / 2) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left - space) / 0.254, (l.Bottom - l.Top) / 0.254))
            Else
              Dim imgHei As Single = (l.Right - l.Left) / scale
              Dim space As Single = (l.Bottom - l.Top) - imgHei
              e.Graphics.DrawImage(CType(Value, Image), New RectangleF((left + l.Left) / 0.254, (top + l.Top + space / 2) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top - space) / 0.254))
            End If
          Else
            Dim d As String
            ' A Format string is applied only to values that are not strings, using VB Format: "n"
            ' on 1234.5 gives the culture's grouped two-decimal form. Strings pass through
            ' unchanged.
            If l.Format <> String.Empty Then
              If TypeOf Value Is String Then
                d = CStr(Value)
              Else
                d = Format(Value, l.Format)
              End If
            Else
              d = Value.ToString
            End If
            ' SplitField is 1-based: with text "A;B;C", separator ";" and SplitField 2, "B" is
            ' kept. If there are fewer parts the whole text stays.
            If l.SplitField > 0 AndAlso l.SplitString <> String.Empty Then
              Dim a As String() = d.Split(l.SplitString)
              If a.Length >= l.SplitField Then
                d = a(l.SplitField - 1)
              End If
            End If
            ' Clip variants pad and then cut to exactly TotalLength from the left end. "123" with
            ' LeftClip, "0", 6 gives "000123". "12345678" gives "123456". PackingCount 12 with
            ' format "000" and RightClip to 4 gives "012", padded to "0120".
            If l.TotalLength > 0 AndAlso l.Padding > 0 Then
              Select Case l.Padding
                Case PaddingEnum.Left : d = d.PadLeft(l.TotalLength, l.PaddingChar)
                Case PaddingEnum.LeftClip : d = d.PadLeft(l.TotalLength, l.PaddingChar).Substring(0, l.TotalLength)
                Case PaddingEnum.Right : d = d.PadRight(l.TotalLength, l.PaddingChar)
                Case PaddingEnum.RightClip : d = d.PadRight(l.TotalLength, l.PaddingChar).Substring(0, l.TotalLength)
              End Select
            End If
            ' "#More+" adds the text plus a space and "#More" adds it bare. Nothing is drawn; the
            ' text waits for the next normal field. In Label28x78, article no, "/" and the
            ' supplier article no print as "1234 / ABC".
            If l.FontName.ToLower.StartsWith("#more") Then
              If l.FontName.ToLower = "#more+" Then
                mMore &= d & " "
              Else
                mMore &= d
              End If
            Else
              If mMore <> String.Empty Then
                d = mMore & d
                mMore = String.Empty
              End If
              ' Barcodes are drawn only for String, Decimal or Integer values. A Date or other
              ' type under a barcode font draws nothing. Any prefix collected in mMore is part of
              ' the encoded text.
              If l.FontName.StartsWith("#") Then ' It's a barcode
                If TypeOf Value Is String OrElse TypeOf Value Is Decimal OrElse TypeOf Value Is Integer Then
                  Select Case l.FontName.Substring(1).ToLower
                    ' QR codes are fitted into the Left/Top–Right/Bottom box with the same
                    ' aspect-keeping centring as images, so that box must have a non-zero size.
                    Case "qr"
                      Dim qr As New QrCode
                      Dim bmp As Bitmap = qr.Encode(d, 1, 0)
                      Dim dpi As Single = 21.166666F
                      bmp.SetResolution(dpi, dpi)
                      Dim scale As Single = bmp.Width / bmp.Height
                      If scale < ((l.Right - l.Left) / (l.Bottom - l.Top)) Then
                        Dim imgWid As Single = (l.Bottom - l.Top) * scale
                        Dim space As Single = (l.Right - l.Left) - imgWid
                        e.Graphics.DrawImage(bmp, New RectangleF((left + l.Left + space / 2) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left - space) / 0.254, (l.Bottom - l.Top) / 0.254))
                      Else
                        Dim imgHei As Single = (l.Right - l.Left) / scale
                        Dim space As Single = (l.Bottom - l.Top) - imgHei
                        e.Graphics.DrawImage(bmp, New RectangleF((left + l.Left) / 0.254, (top + l.Top + space / 2) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top - space) / 0.254))
                      End If
                    Case "code128"
                      ' At a custom printer resolution that is not a multiple of 100 (for example
                      ' 203 dpi), the bitmap gets the device dpi so each bitmap pixel is one
                      ' printer dot. sc = CInt(203/100) = 2. The position is snapped to whole
                      ' hundredths, then scaled: Left 3 mm → CInt(11.81) = 12 → 100/203 × 12 × 2 ≈
                      ' 11.8.
                      If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        Dim sc As Integer = e.Graphics.DpiX / 100
                        Dim bmp As Bitmap = Code128.GetCode128(d, l.Size, sc, False, False)
                        bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                        If l.Vertical Then
                          bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        End If
                        e.Graphics.DrawImage(bmp, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * sc, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * sc))
                      Else
                        ' Otherwise the barcode is built with 2 as the third argument and stamped
                        ' at 200 dpi, then drawn at its native physical size at the rounded field
                        ' position. Size goes to the generator unchanged, and Right/Bottom are
                        ' ignored.
                        Dim bmp As Bitmap = Code128.GetCode128(d, l.Size, 2, False, False)
                        bmp.SetResolution(200, 200)
                        If l.Vertical Then
                          bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        End If
                        e.Graphics.DrawImage(bmp, CInt((left + l.Left) / 0.254), CInt((top + l.Top) / 0.254))
                      End If
                    ' The same as Code128 but with half the third argument (1 at the standard
                    ' resolution), giving a narrower code for small labels.
                    Case "smallcode128"
                      If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        Dim sc As Integer = e.Graphics.DpiX / 100
                        Dim bmp As Bitmap = Code128.GetCode128(d, l.Size, sc / 2, False, False)
                        bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                        If l.Vertical Then
                          bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        End If
                        e.Graphics.DrawImage(bmp, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * sc, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * sc))
                      Else
                        Dim bmp As Bitmap = Code128.GetCode128(d, l.Size, 1, False, False)
                        bmp.SetResolution(200, 200)
                        If l.Vertical Then
                          bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        End If
                        e.Graphics.DrawImage(bmp, CInt((left + l.Left) / 0.254), CInt((top + l.Top) / 0.254))
                      End If
                    Case "ean13"
                      ' Text that is not a valid GTIN-13 is still printed, as Code128, so a
                      ' missing or odd EAN does not leave the field blank.
                      If Ean.IsGTIN13(d) Then
                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                          Dim sc As Integer = e.Graphics.DpiX / 100
                          Dim bmp As Bitmap = Ean.GetEan13(d, l.Size, sc)
                          bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                          If l.Vertical Then
                            bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                          End If
                          e.Graphics.DrawImage(bmp, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * sc, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * sc))
                        Else
                          Dim bmp As Bitmap = Ean.GetEan13(d, l.Size, 2)
                          bmp.SetResolution(200, 200)
                          If l.Vertical Then
                            bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                          End If
                          e.Graphics.DrawImage(bmp, CInt((left + l.Left) / 0.254), CInt((top + l.Top) / 0.254))
                        End If
                      Else
                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                          Dim sc As Integer = e.Graphics.DpiX / 100
                          Dim bmp As Bitmap = Code128.GetCode128(d, l.Size, sc, False, False)
                          bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                          If l.Vertical Then
                            bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                          End If
                          e.Graphics.DrawImage(bmp, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * sc, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * sc))
                        Else
                          Dim bmp As Bitmap = Code128.GetCode128(d, l.Size, 2, False, False)
                          bmp.SetResolution(200, 200)
                          If l.Vertical Then
                            bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                          End If
                          e.Graphics.DrawImage(bmp, CInt((left + l.Left) / 0.254), CInt((top + l.Top) / 0.254))
                        End If
                      End If
                    ' Interleaved 2 of 5 uses the same resolution handling. The Label95x44 layout
                    ' feeds it fixed-length padded digits.
                    Case "interleaved2of5"
                      If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                        Dim sc As Integer = e.Graphics.DpiX / 100
                        Dim bmp As Bitmap = Interleaved2of5.Get2of5(d, l.Size, sc)
                        bmp.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                        If l.Vertical Then
                          bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        End If
                        e.Graphics.DrawImage(bmp, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * sc, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * sc))
                      Else
                        Dim bmp As Bitmap = Interleaved2of5.Get2of5(d, l.Size, 2)
                        bmp.SetResolution(200, 200)
                        If l.Vertical Then
                          bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        End If
                        e.Graphics.DrawImage(bmp, CInt((left + l.Left) / 0.254), CInt((top + l.Top) / 0.254))
                      End If
                  End Select
                End If
              Else
                ' Reconfigures the shared StringFormat for each field: Align sets horizontal
                ' alignment, and Vertical turns the text to run top to bottom.
                mStringAlignment.Alignment = l.Align
                If l.Vertical Then
                  mStringAlignment.FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.DirectionVertical
                Else
                  mStringAlignment.FormatFlags = 0
                End If
                ' Right = 0 draws at the Left/Top point with no box; alignment is then measured
                ' from that point.
                If l.Right = 0 Then ' One line, not format
                  e.Graphics.DrawString(d, mFonts(l.FontName & "." & l.Size & "." & CInt(l.FontStyle)), mBrushes(l.Color.ToArgb), (left + l.Left) / 0.254, (top + l.Top) / 0.254, mStringAlignment)
                Else
                  ' Bottom = 0 wraps at the box width and draws into a rectangle just as tall as
                  ' the measured text. Rectangle converts its arguments to whole hundredths of an
                  ' inch.
                  If l.Bottom = 0 Then ' On line, auto format
                    Dim w As SizeF = e.Graphics.MeasureString(d, mFonts(l.FontName & "." & l.Size & "." & CInt(l.FontStyle)), CInt((l.Right - l.Left) / 0.254))
                    e.Graphics.DrawString(d, mFonts(l.FontName & "." & l.Size & "." & CInt(l.FontStyle)), mBrushes(l.Color.ToArgb), New Rectangle((left + l.Left) / 0.254, (top + l.Top) / 0.254, w.Width, w.Height), mStringAlignment)
                  Else ' Both format and autosize
                    ' A full box clips and aligns the text inside Left/Top–Right/Bottom, which is
                    ' how the price is right-aligned in most stock layouts.
                    e.Graphics.DrawString(d, mFonts(l.FontName & "." & l.Size & "." & CInt(l.FontStyle)), mBrushes(l.Color.ToArgb), New Rectangle((left + l.Left) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top) / 0.254), mStringAlignment)
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Single-label page at the paper origin. HasMorePages is False unless mMultiPage was forced on,
  ''' which then makes one page per copy.
  ''' </summary>
  Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
    DrawFields(e, 0, 0)
    e.HasMorePages = HasMorePages()
  End Sub

	''' <summary>
	''' Fills a sheet row by row with labels from the shared cursor. Each cell's offset is the
	''' margin plus index × (label size + gap): with LabelA4_3_7, columns start at 8, 73 and 138 mm
	''' and rows at 1, 40 … 235 mm. currentLabel here is the column, not the label cursor.
	''' </summary>
	Private Sub PrintMultiPage(sender As Object, e As PrintPageEventArgs)
		Dim currentLabel As Integer
		Dim currentRow As Integer
		Dim currentLeft As Single = 0.0F
		Dim currentTop As Single = 0.0F
		' Stops after LabelCountY full rows. If labels remain, HasMorePages is still True and the
		' next page starts again at the first cell.
		While currentRow < mLabelLayout.LabelCountY
			currentLeft = mLabelLayout.MarginX + currentLabel * (mLabelLayout.LabelWidth + mLabelLayout.LabelGapX)
			currentTop = mLabelLayout.MarginY + currentRow * (mLabelLayout.LabelHeight + mLabelLayout.LabelGapY)
			DrawFields(e, currentLeft, currentTop)
			currentLabel += 1
			If currentLabel = mLabelLayout.LabelCountX Then
				currentRow += 1
				currentLabel = 0
			End If
			' Advances the cursor after every cell. When nothing is left the loop exits and the
			' rest of the sheet stays blank.
			e.HasMorePages = HasMorePages()
			If Not e.HasMorePages Then Exit While
		End While
	End Sub

	''' <summary>
	''' Moves the shared cursor one step and reports whether anything is left. The order is copy
	''' first, then size/colour (only with PrintSizeColor.All), then the next label. It is always
	''' False when mMultiPage is off.
	''' </summary>
	Private Function HasMorePages() As Boolean
		If Not mMultiPage Then
			Return False
		Else
			' With three copies of an article that has two sizes, the steps are copies 1–3 of size
			' 1, then copies 1–3 of size 2, then the next label with copy and size back at 0.
			If mArticleLabels(mCurrentLabel).PrintSizeColor = PrintSizeColor.All Then
				mCurrentCopy += 1
				If mCurrentCopy < mArticleLabels(mCurrentLabel).Count Then
					Return True
				Else
					mCurrentSize += 1
					If mCurrentSize < mArticleLabels(mCurrentLabel).Article.SizeColors.Count Then
						mCurrentCopy = 0
						Return True
					Else
						mCurrentCopy = 0
						mCurrentSize = 0
						mCurrentLabel += 1
						If mCurrentLabel < mArticleLabels.Count Then
							Return True
						End If
					End If
				End If
			Else
				' Labels that do not print every size only count copies. After the last copy,
				' later labels with a count of 0 are skipped so no empty page is drawn.
				mCurrentCopy += 1
				If mCurrentCopy < mArticleLabels(mCurrentLabel).Count Then
					Return True
				Else
					mCurrentCopy = 0
					mCurrentSize = 0
					mCurrentLabel += 1
					While mCurrentLabel < mArticleLabels.Count
						If mArticleLabels(mCurrentLabel).Count > 0 Then
							Return True
						Else
							mCurrentLabel += 1
						End If
					End While
				End If
			End If
			Return False
		End If
	End Function

	''' <summary>
	''' Builds the predefined layout for a label type, named with the string from the enum's type
	''' converter. Sizes and positions are millimetres. A field with no FontName keeps the
	''' LabelLayoutField default, and fields with no Right/Bottom draw as single point text. An
	''' unknown type returns an empty LabelLayout.
	''' </summary>
	Public Shared Function MakeLabelLayout(labelType As ArticleLabelType) As LabelLayout
    Select Case labelType
      Case ArticleLabelType.JewleryLabel
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 60, .Height = 25, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description"
        f.Left = 1
        f.Top = 1
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 3
        f.Top = 6
        f.Size = 12
        f.Format = "c"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo"
        f.Left = 1
        f.Top = 15
        f.Size = 30
        f.FontName = "#Code128"
        Return ll
      Case ArticleLabelType.JewleryLabelEan
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 60, .Height = 25, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description"
        f.Left = 1
        f.Top = 1
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 3
        f.Top = 6
        f.Size = 12
        f.Format = "c"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo"
        f.Left = 1
        f.Top = 15
        f.Size = 30
        f.FontName = "#Ean13"
        Return ll
      Case ArticleLabelType.Label28x78
        ' Width and height are given with Landscape set, so the 28 × 78 label prints turned.
        ' Article number and "/" are collected with "#More+" and put in front of the supplier
        ' article number.
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Height = 78, .Width = 28, .Landscape = True}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now"
        f.Left = 60
        f.Top = 3
        f.Format = "d"
        f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description"
        f.Left = 3
        f.Top = 6
        f.Right = 78
        f.Bottom = 15
        f.Size = 12
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo"
        f.Left = 3
        f.Top = 16
        f.Size = 30
        f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo"
        ' The two "#More+" fields produce "articleNo / ", which the SupplierArticleNo field below
        ' prints before its own text.
        f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=/"
        f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "SupplierArticleNo"
        f.Left = 3
        f.Top = 21
        f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 0
        f.Top = 15
        f.Right = 75
        f.Bottom = 25
        f.Size = 24
        f.Align = StringAlignment.Far
        f.Format = "n"
        f.FontName = "Arial Narrow"
        Return ll
      Case ArticleLabelType.Label35x15P
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Height = 15, .Width = 35, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo"
        f.FontName = "#Code128"
        f.Left = 0
        f.Top = 3
        f.Size = 30
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 2
        f.Top = 5
        f.Format = "c"
        f.Size = 12
        Return ll
      Case ArticleLabelType.Label35x35P_Date
        ' Prints only the current date in day.month form, large, for dating goods.
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Height = 35, .Width = 35, .Landscape = True}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now"
        f.Left = 0
        f.Top = 25
        f.Size = 24
        f.Format = "dd.MM"
        Return ll
      Case ArticleLabelType.Label36x20P
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 36, .Height = 20, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description"
        f.Left = 1
        f.Top = 1
        f.Right = 35
        f.Bottom = 6
        f.Size = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo"
        f.Left = 3
        f.Top = 7
        f.Size = 25
        f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo"
        f.Left = 1
        f.Top = 11
        f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 0
        f.Top = 13
        f.Right = 35
        f.Bottom = 19
        f.Size = 12
        f.Align = StringAlignment.Far
        f.Format = "c"
        Return ll
      Case ArticleLabelType.Label40x27P
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        ' The filled bar across the top 6 mm comes first so the white setup name drawn next shows
        ' on top of it; swapping their order would hide the name.
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 11 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 11 : f.Size = 30 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 16 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 0 : f.Top = 20 : f.Right = 34 : f.Bottom = 26 : f.Size = 12 : f.Format = "c" : f.Align = StringAlignment.Far
        Return ll
      Case ArticleLabelType.Label40x27P_EAN
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 11 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.Left = 3 : f.Top = 11 : f.Size = 30 : f.FontName = "#Ean13"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 0 : f.Top = 20 : f.Right = 34 : f.Bottom = 26 : f.Size = 12 : f.Format = "c" : f.Align = StringAlignment.Far
        Return ll
      Case ArticleLabelType.Label40x27P_EAN_ArtNo
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 1 : f.Right = 39 : f.Bottom = 8 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        ' Centred in a box from 1 to 39 mm, so the article number sits in the middle of the label
        ' under the description.
        f.Field = "#Articleno" : f.Left = 1 : f.Top = 11 : f.Size = 9 : f.Right = 39 : f.Bottom = 16 : f.Align = StringAlignment.Center
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.Left = 5 : f.Top = 17 : f.Size = 30 : f.FontName = "#Ean13"
        Return ll
      Case ArticleLabelType.Label40x27P_SizeColor
        ' Made for labels printed per size/colour: "#Size", "#Color" and "#EanNo" change with the
        ' size/colour cursor, while Name and SupplierArticleNo come from the article.
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "Name" : f.Left = 1 : f.Top = 1 : f.Right = 39 : f.Bottom = 4 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "SupplierArticleNo" : f.Left = 1 : f.Top = 11 : f.Size = 9 : f.Right = 20 : f.Bottom = 16
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.Left = 5 : f.Top = 17 : f.Size = 30 : f.FontName = "#Ean13"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 20 : f.Top = 11 : f.Right = 39 : f.Bottom = 15 : f.Size = 12 : f.Format = "n" : f.Align = StringAlignment.Far
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Size" : f.Left = 1 : f.Top = 5 : f.Right = 15 : f.Bottom = 8 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Color" : f.Left = 18 : f.Top = 5 : f.Right = 39 : f.Bottom = 8 : f.Size = 9
        Return ll
      Case ArticleLabelType.Label40x27P_NoPrice
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 15 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 15 : f.Size = 30 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 20 : f.Size = 9
        Return ll
      Case ArticleLabelType.Label40x27P_NoPrice_EAN
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 15 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.Left = 3 : f.Top = 15 : f.Size = 30 : f.FontName = "#Ean13"
        Return ll
      Case ArticleLabelType.Label40x27P_SmallCode
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 11 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 11 : f.Size = 30 : f.FontName = "#SmallCode128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 16 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 0 : f.Top = 20 : f.Right = 34 : f.Bottom = 26 : f.Size = 12 : f.Format = "c" : f.Align = StringAlignment.Far
        Return ll
      Case ArticleLabelType.Label40x27P_SmallFont
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 17 : f.Size = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 17 : f.Size = 30 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 22 : f.Size = 9
        Return ll
      Case ArticleLabelType.Label40x27PP
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 11 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 11 : f.Size = 30 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 16 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 0 : f.Top = 20 : f.Right = 39 : f.Bottom = 26 : f.Size = 12 : f.Format = "c" : f.Align = StringAlignment.Far
        f = ll.LabelLayoutFields.AddNew
        f.Field = "SuggestedPriceWithVat" : f.Left = 1 : f.Top = 21 : f.Right = 20 : f.Bottom = 26 : f.Size = 9 : f.Format = "c"
        Return ll
      Case ArticleLabelType.Label40x27Ticket
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle" : f.Left = 0 : f.Top = 0 : f.Right = 40 : f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name" : f.Left = 0 : f.Top = 1 : f.Right = 40 : f.Bottom = 5 : f.Align = StringAlignment.Center : f.Size = 9 : f.Color = System.Drawing.Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 11 : f.Size = 12
        f = ll.LabelLayoutFields.AddNew
        ' Builds "date / " in front of the order ID from the extra info, which is drawn at 1,13.
        f.Field = "#Now" : f.Format = "d" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=/" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.ID" : f.Left = 1 : f.Top = 13 : f.Size = 9
        Return ll
      Case ArticleLabelType.Label40x60P
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 60, .Landscape = True}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "StandardLocation"
        f.Left = 0
        f.Top = 12
        f.Right = 60
        f.Bottom = 18
        f.Size = 12
        f.Align = StringAlignment.Center
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now"
        f.Left = 0
        f.Top = 20
        f.Right = 60
        f.Bottom = 26
        f.Size = 12
        f.Align = StringAlignment.Center
        Return ll
      Case ArticleLabelType.Label43x25P
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 43, .Height = 25, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 43
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 43
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description"
        f.Left = 1
        f.Top = 7
        f.Right = 43
        f.Bottom = 11
        f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno"
        f.Left = 3
        f.Top = 11
        f.Size = 30
        f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno"
        f.Left = 3
        f.Top = 16
        f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 0 : f.Top = 19 : f.Right = 40 : f.Bottom = 24 : f.Size = 12 : f.Format = "c" : f.Align = StringAlignment.Far
        Return ll
      Case ArticleLabelType.Label45x27x2
        ' Two 45 mm labels side by side on one 93 mm page. Every field is repeated 47 mm further
        ' right, and each price is white text on its own filled box.
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 93, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 3 : f.Right = 44 : f.Bottom = 6 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 50 : f.Top = 3 : f.Right = 92 : f.Bottom = 6 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 7 : f.FontName = "#Code128" : f.Size = 30
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 50 : f.Top = 7 : f.FontName = "#Code128" : f.Size = 30
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 3 : f.Top = 12 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Articleno" : f.Left = 50 : f.Top = 12 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle" : f.Left = 3 : f.Top = 18 : f.Right = 23 : f.Bottom = 26
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle" : f.Left = 50 : f.Top = 18 : f.Right = 70 : f.Bottom = 26
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 4 : f.Top = 19 : f.Right = 22 : f.Bottom = 25 : f.Color = Color.White : f.Format = "n" : f.Align = StringAlignment.Far
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 51 : f.Top = 19 : f.Right = 69 : f.Bottom = 25 : f.Color = Color.White : f.Format = "n" : f.Align = StringAlignment.Far
        Return ll
      Case ArticleLabelType.Label54x70L
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 54, .Height = 70, .Landscape = True}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 3 : f.Right = 57 : f.Bottom = 10 : f.Size = 20 : f.FontStyle = FontStyle.Bold
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Line" : f.Left = 3 : f.Top = 15 : f.Right = 57 : f.Bottom = 15 : f.Size = 3
        f = ll.LabelLayoutFields.AddNew
        ' The custom format groups the digits and adds a fixed ",-" suffix, for example 1234 as
        ' "1,234,-" with the culture's grouping separator.
        f.Field = "#Price" : f.Left = 3 : f.Top = 25 : f.Right = 57 : f.Bottom = 40 : f.Size = 40 : f.FontStyle = FontStyle.Bold : f.Format = "#,##0"",-"""
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 5 : f.Top = 16 : f.Size = 40 : f.FontName = "#Code128"
        Return ll
      Case ArticleLabelType.Label75x25_4L
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 75, .Height = 25.4, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 0 : f.Right = 72 : f.Bottom = 10 : f.Size = 11
        f = ll.LabelLayoutFields.AddNew
        f.Field = "Supplier.Name" : f.Left = 3 : f.Top = 10 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 14 : f.Size = 30 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 19 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 3 : f.Right = 72 : f.Top = 16 : f.Bottom = 24 : f.Size = 18 : f.Align = StringAlignment.Far : f.Format = "n"
        Return ll
      Case ArticleLabelType.Label75x31P
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 75, .Height = 31, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 75
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 75
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 6 : f.Right = 72 : f.Bottom = 15 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 16 : f.Size = 40 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 24 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 3 : f.Right = 72 : f.Top = 20 : f.Bottom = 28 : f.Size = 18 : f.Align = StringAlignment.Far : f.Format = "n"
        Return ll
      Case ArticleLabelType.Label75x31P_NoPrice
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 75, .Height = 31, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 75
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 75
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 6 : f.Right = 72 : f.Bottom = 15 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 16 : f.Size = 40 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 24 : f.Size = 9
        Return ll
      Case ArticleLabelType.Label78x28
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 78, .Height = 28, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now" : f.Left = 50 : f.Top = 3 : f.Right = 75 : f.Bottom = 6 : f.Align = StringAlignment.Far : f.Size = 8 : f.Format = "d"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 6 : f.Right = 72 : f.Bottom = 15 : f.Size = 12
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 3 : f.Top = 16 : f.Size = 30 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=/" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "SupplierArticleNo" : f.Left = 3 : f.Top = 21 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 3 : f.Right = 72 : f.Top = 17 : f.Bottom = 27 : f.Size = 24 : f.FontName = "Arial Narrow" : f.Align = StringAlignment.Far : f.Format = "n"
        Return ll
      Case ArticleLabelType.Label80x100
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 80, .Height = 100, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Logo"
        f.Left = 1
        f.Top = 1
        f.Right = 79
        f.Bottom = 20
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 20
        f.Right = 80
        f.Bottom = 24
        f.Size = 12
        f.Align = StringAlignment.Center
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 0 : f.Right = 80 : f.Top = 50 : f.Bottom = 55 : f.Size = 12 : f.Align = StringAlignment.Center
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now" : f.Left = 1 : f.Top = 95 : f.Size = 12 : f.Format = "d"
        f = ll.LabelLayoutFields.AddNew
        ' The ID from the extra info as a Code128 barcode. It needs a String, Decimal or Integer
        ' value, otherwise nothing is drawn.
        f.Field = "#ExternalData.ID" : f.Left = 50 : f.Top = 60 : f.Size = 30 : f.FontName = "#Code128"
        Return ll
      Case ArticleLabelType.Label95x44CybeNix
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 95, .Height = 44, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        ' NobbNo is collected with a trailing space, then printed in front of the description at
        ' 5,3.
        f.Field = "NobbNo" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 5 : f.Top = 3
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Levnr: 071332" : f.Left = 5 : f.Top = 7
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Antall:" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "PackingCount" : f.Left = 35 : f.Top = 7
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Grossistlager" : f.Left = 62 : f.Top = 7
        f = ll.LabelLayoutFields.AddNew
        ' These two fields collect "071332" and the six-digit clipped NobbNo with no space, and
        ' the result is put in front of the Interleaved 2 of 5 text built from PackingCount.
        f.Field = "=071332" : f.FontName = "#More"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "NobbNo" : f.FontName = "#More" : f.Padding = PaddingEnum.LeftClip : f.PaddingChar = "0"c : f.TotalLength = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "PackingCount" : f.Format = "000" : f.Padding = PaddingEnum.RightClip : f.PaddingChar = "0"c : f.TotalLength = 4 : f.FontName = "#Interleaved2of5" : f.Size = 40 : f.Left = 5 : f.Top = 18
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.FontName = "#Ean13" : f.Size = 40 : f.Left = 5 : f.Top = 27
        Return ll
      Case ArticleLabelType.LabelA4_3_7
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 210, .Height = 297, .Landscape = False}
        ' A4 sheet of 3 × 7 labels, each 62 × 36 mm with 3 mm gaps, 8 mm left margin and 1 mm top
        ' margin; PrintMultiPage positions each label from these values.
        ll.MultiPage = True
        ll.LabelWidth = 62
        ll.LabelHeight = 36
        ll.LabelGapX = 3
        ll.LabelGapY = 3
        ll.LabelCountX = 3
        ll.LabelCountY = 7
        ll.MarginX = 8
        ll.MarginY = 1
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 3 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.Left = 3 : f.Top = 8 : f.Size = 40 : f.FontName = "#Ean13"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now" : f.Format = "d" : f.Left = 39 : f.Top = 8 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "PackingCount" : f.Left = 49 : f.Top = 15 : f.Size = 8 : f.Format = "#"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 5 : f.Top = 25 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "SupplierArticleNo" : f.Left = 5 : f.Top = 29 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price" : f.Left = 1 : f.Top = 28 : f.Right = 61 : f.Bottom = 35 : f.Align = StringAlignment.Far : f.Format = "n" : f.FontName = "Arial Narrow" : f.Size = 18
        Return ll
      Case ArticleLabelType.LabelA4_3_7NamePrice
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 210, .Height = 297, .Landscape = False}
        ll.MultiPage = True
        ll.LabelWidth = 62
        ll.LabelHeight = 36
        ll.LabelGapX = 3
        ll.LabelGapY = 3
        ll.LabelCountX = 3
        ll.LabelCountY = 7
        ll.MarginX = 8
        ll.MarginY = 1
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 3 : f.Top = 3 : f.Right = 59 : f.Bottom = 10 : f.Size = 22
        f = ll.LabelLayoutFields.AddNew
        ' Price, "/", and alternative price are collected and printed by the empty "=" field
        ' below, centred. The "/" and the second price appear only when AlternativePrice2 is above
        ' 0: 199 and 149 give "199.00 / 149.00", 199 alone gives "199.00 ".
        f.Field = "#Price" : f.FontName = "#More+" : f.Format = "n"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=/" : f.FontName = "#More+"
        f.RuleField1 = "AlternativePrice2" : f.RuleOperator = RuleOperator.More : f.RuleField2 = "=0"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#AlternativePrice2" : f.FontName = "#More" : f.Format = "n"
        f.RuleField1 = "AlternativePrice2" : f.RuleOperator = RuleOperator.More : f.RuleField2 = "=0"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=" : f.Left = 0 : f.Top = 24 : f.Right = 62 : f.Bottom = 31 : f.Size = 22 : f.Align = StringAlignment.Center
        Return ll
      Case ArticleLabelType.LabelA4_5_3L
        ' A 3 × 5 grid of 99 × 39 mm labels with no margins or gaps, on a sheet printed landscape.
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 210, .Height = 297, .Landscape = True}
        ll.MultiPage = True
        ll.LabelWidth = 99
        ll.LabelHeight = 39
        ll.LabelCountX = 3
        ll.LabelCountY = 5
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 5 : f.Top = 5 : f.Right = 98 : f.Bottom = 12 : f.Size = 18 : f.FontName = "Arial Narrow"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "Description" : f.Left = 5 : f.Top = 12 : f.Right = 98 : f.Bottom = 16 : f.Size = 12 : f.FontName = "Arial Narrow"
        f = ll.LabelLayoutFields.AddNew
        ' The EAN is joined with no space to "   Lev:" and a space, and then the supplier number
        ' field prints the whole line.
        f.Field = "#EanNo" : f.FontName = "#More"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=   Lev:" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "Supplier.SupplierNo" : f.Left = 5 : f.Top = 17 : f.Right = 98 : f.Bottom = 20 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 6 : f.Top = 23 : f.Size = 40 : f.FontName = "#Code128"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ArticleNo" : f.Left = 5 : f.Top = 31 : f.Size = 8
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Pris pr. KG"
        f.Left = 49 : f.Right = 96 : f.Top = 25 : f.Bottom = 29 : f.Size = 8 : f.Align = StringAlignment.Far
        ' The fixed text shows only when the article's CountFromScale compares equal to 1.
        f.RuleField1 = "CountFromScale" : f.RuleOperator = RuleOperator.Equals : f.RuleField2 = "=1"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Price"
        f.Left = 0 : f.Right = 98 : f.Top = 29 : f.Bottom = 38 : f.Size = 24 : f.Align = StringAlignment.Far : f.Format = "n"
        Return ll
      Case ArticleLabelType.LabelOrderIDUnitCount
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 80, .Height = 15, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        ' Builds "orderID - " in front of the label count, drawn at the count field's default
        ' position. Then "date -> " goes in front of the order's delivery date at 0,7.
        f.Field = "#ExternalData.Order.ID" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=-" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Count"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now" : f.FontName = "#More+" : f.Format = "d"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=->" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.Order.DeliveryDate" : f.Format = "d" : f.Left = 0 : f.Top = 7
        Return ll
      Case ArticleLabelType.LabelOrderBarcode
        ' Label for boxes and bags going to customers: customer name, phone number and order number as text and barcode.
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 50, .Height = 25, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.Customer.Name" : f.Left = 2 : f.Top = 2
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.Customer.Telephone" : f.Size = 9 : f.Left = 2 : f.Top = 6
        f = ll.LabelLayoutFields.AddNew
        ' "#more" adds the literal "%%d" with no space, so the Code128 barcode below encodes that
        ' prefix followed by the order ID. The text line under it gets its own "Ordrenr. " prefix.
        f.Field = "=%%d" : f.FontName = "#more"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.ID" : f.FontName = "#Code128" : f.Size = 40 : f.Left = 2 : f.Top = 10
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Ordrenr." : f.FontName = "#more+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.ID" : f.Size = 9 : f.Left = 5 : f.Top = 17
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Now" : f.Format = "d" : f.Size = 6 : f.Left = 2 : f.Top = 22
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Count" : f.Size = 6 : f.Left = 40 : f.Top = 22 : f.Right = 48 : f.Bottom = 24 : f.Align = StringAlignment.Far
        Return ll
      Case ArticleLabelType.GiftcardNoLabel
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 50, .Height = 22, .Landscape = False}
        ll.Description = "Sett denne som standard etikett og velg ""Skriv etiketter"" på gavekortvaren. Det vil da skrives ut en strekkode som er gavekortnummeret når man selger gavekort. NB! Man kan ikke selge flere gavekort på samme ordrelinje."
        Dim f = ll.LabelLayoutFields.AddNew
        ' Serial numbers from the extra info, both as a barcode and as text below it.
        f.Field = "#ExternalData.SerialNumbersString" : f.Left = 5 : f.Top = 5 : f.FontName = "#Code128" : f.Size = 40
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#ExternalData.SerialNumbersString" : f.Left = 5 : f.Top = 16
        Return ll
      Case ArticleLabelType.Label40x27P_ShelfLife
        Dim ll As New LabelLayout With {.Name = TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
        Dim f = ll.LabelLayoutFields.AddNew
        f.Field = "#FillRectangle"
        f.Left = 0
        f.Top = 0
        f.Right = 40
        f.Bottom = 6
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Setup.Name"
        f.Left = 0
        f.Top = 1
        f.Right = 40
        f.Bottom = 5
        f.Align = StringAlignment.Center
        f.Size = 9
        f.Color = Color.White
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#Description" : f.Left = 1 : f.Top = 7 : f.Right = 40 : f.Bottom = 11 : f.Size = 9
        f = ll.LabelLayoutFields.AddNew
        f.Field = "#EanNo" : f.Left = 3 : f.Top = 11 : f.Size = 30 : f.FontName = "#Ean13"
        f = ll.LabelLayoutFields.AddNew
        ' The first prompt proposes the current "Now" and stores the answer as "Now" (the packing
        ' date). The second asks for a whole number of days stored as "dager". The last field
        ' prints "Now" plus that many days. With a packing date of the 10th and 5 days, the
        ' best-before line shows the 15th.
        f.Field = "?date,=Now,Pakkedato:"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "?integer,dager,Holdbarhet?"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Pakkedato:" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "%Now" : f.Left = 0 : f.Top = 17 : f.Right = 40 : f.Bottom = 21 : f.Size = 10 : f.Format = "dd.MM.yyyy"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "=Best før:" : f.FontName = "#More+"
        f = ll.LabelLayoutFields.AddNew
        f.Field = "%Now+%dagerd" : f.Left = 0 : f.Top = 22 : f.Right = 40 : f.Bottom = 27 : f.Size = 10 : f.Format = "dd.MM.yyyy"
        Return ll
      Case Else
        Return New LabelLayout
    End Select
  End Function

#Region " IDisposable Support "
  Private disposedValue As Boolean

  ''' <summary>
  ''' Releases what the instance created: the print document, the cached brushes and fonts, and the
  ''' StringFormat objects. It also clears the label list, which is the caller's own list when it
  ''' was assigned through ArticleLabels.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If mArticleLabels IsNot Nothing Then
          mArticleLabels.Clear()
        End If
        If mPrintDocument IsNot Nothing Then
          mPrintDocument.Dispose()
        End If
        If mBrushes IsNot Nothing Then
          For Each b In mBrushes
            If b.Value IsNot Nothing Then
              b.Value.Dispose()
            End If
          Next
        End If
        If mFonts IsNot Nothing Then
          For Each f In mFonts
            If f.Value IsNot Nothing Then
              f.Value.Dispose()
            End If
          Next
        End If
        If mStdFont IsNot Nothing Then mStdFont.Dispose()
        If mMedFont IsNot Nothing Then mMedFont.Dispose()
        If mExLrgFont IsNot Nothing Then mExLrgFont.Dispose()
        If mLrgFont IsNot Nothing Then mLrgFont.Dispose()
        If mRight IsNot Nothing Then
          mRight.Dispose()
        End If
        If mStringAlignment IsNot Nothing Then
          mStringAlignment.Dispose()
        End If
      End If
    End If
    ' Set even when disposing is False, so a later Dispose(True) does nothing.
    Me.disposedValue = True
  End Sub

  ''' <summary>
  ''' Public entry point; it releases managed resources right away and, with no finaliser, does
  ''' nothing else.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
#End Region

End Class
