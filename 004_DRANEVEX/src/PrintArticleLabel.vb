' Prints article labels on a System.Drawing.Printing document whose page size and field positions
' come from a LabelLayout measured in millimetres. PrintLabels sets up the document, the cached
' fonts and brushes and the Vars dictionary, then either prints one job per label (with printer
' copies) or a single paged job. In the paged job, BeginPrint resets a shared cursor
' (mCurrentLabel, mCurrentSize, mCurrentCopy) and HasMorePages advances it after each drawn label.
' DrawFields walks the layout's fields for the label under the cursor, resolves each value and
' renders text, shapes, images, QR codes or barcodes. MakeLabelLayout builds the predefined
' layouts that PrintLabels consumes.
Imports System.Drawing.Printing
Imports PELLANOR

''' <summary>
''' Owns the print document, the fonts, the brushes and the StringFormat objects created while
''' printing, and releases them in Dispose. Instances keep state between calls: the property cache,
''' the Setup instance and the Vars dictionary.
''' </summary>
Public Class PrintArticleLabel
    Implements IDisposable

    ''' <summary>
    ''' Recreated on every PrintLabels call. The PrintPage and BeginPrint handlers are attached to
    ''' this new instance, so handlers from earlier calls stay on the earlier instances.
    ''' </summary>
    Private mPrintDocument As Printing.PrintDocument
    Private mBarCodeType As BarCodeType
    Private mNetPrice As Boolean
    Private mFirmName As String
    ''' <summary>
    ''' Cursor into mArticleLabels. DrawFields, CheckRule and HasMorePages all read the label at
    ''' this index, so it must be valid whenever a page is drawn.
    ''' </summary>
    Private mCurrentLabel As Integer
    ''' <summary>
    ''' Index of the size/colour variant passed to ArticleLabel getters such as GetDescription and
    ''' GetBarCode. Only advanced past zero for labels whose PrintSizeColor is All.
    ''' </summary>
    Private mCurrentSize As Integer
    ''' <summary>
    ''' Counts copies of the current label and variant already drawn in a paged job. HasMorePages
    ''' compares it with the label's Count.
    ''' </summary>
    Private mCurrentCopy As Integer
    ''' <summary>
    ''' True when labels are produced by page iteration instead of printer copies. Set from the
    ''' layout and forced on when the printer reports fewer than two maximum copies.
    ''' </summary>
    Private mMultiPage As Boolean

    Private mArticleLabels As SmartList(Of ArticleLabel)
    ''' <summary>
    ''' Created lazily in PrintLabels and kept afterwards. "#Setup." fields and operands read their
    ''' properties from this instance.
    ''' </summary>
    Private mSetup As Setup

    Private mWidth As Single
    Private mHeight As Single
    Private mGapX As Single
    Private mGapY As Single
    Private mCountX As Integer
    Private mCountY As Integer
    Private mMarginX As Single
    Private mMarginY As Single

    Private mPrintableArea As RectangleF
    Private mStdFont As Font
    Private mMedFont As Font
    Private mExLrgFont As Font
    Private mLrgFont As Font
    Private mRight As StringFormat
    ''' <summary>
    ''' The layout of the current PrintLabels call. DrawFields iterates its fields and
    ''' PrintMultiPage reads its grid settings from it.
    ''' </summary>
    Private mLabelLayout As LabelLayout

    ''' <summary>
    ''' Fonts keyed by font name, size and style joined with dots. Both PrintLabels and the text
    ''' branch of DrawFields build the key with the same expression, so every non-"#" font a field
    ''' needs is already present when text is drawn.
    ''' </summary>
    Private mFonts As Dictionary(Of String, Font)
    ''' <summary>
    ''' Brushes keyed by ARGB value, so fields sharing a colour share one brush. Filled for every
    ''' field, including shapes and barcode fields.
    ''' </summary>
    Private mBrushes As Dictionary(Of Integer, Brush)

    ''' <summary>
    ''' One StringFormat reused by all text fields. DrawFields overwrites Alignment and FormatFlags
    ''' before each DrawString, so no setting carries over from one field to the next.
    ''' </summary>
    Private mStringAlignment As New StringFormat

    ''' <summary>
    ''' Property descriptors of Article, fetched once and reused on later calls. CheckRule and
    ''' plain-named fields resolve article properties through this collection.
    ''' </summary>
    Private mProperties As ComponentModel.PropertyDescriptorCollection

    ''' <summary>
    ''' Named values, each stored as (type, value). PrintLabels seeds "Now", "?" fields add prompted
    ''' or computed entries, and "%" references read them back. The dictionary survives between
    ''' PrintLabels calls unless it is reset.
    ''' </summary>
    Private Vars As New Dictionary(Of String, KeyValuePair(Of Type, Object))

    ''' <summary>
    ''' The getter creates an empty list on first use, so callers can add labels without assigning a
    ''' list first. PrintLabels reads the backing field directly, so an unset list leads to no
    ''' output.
    ''' </summary>
    Public Property ArticleLabels As SmartList(Of ArticleLabel)
        Get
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
    ''' Prints or previews every label in ArticleLabels using LabelLayout. An empty Printer keeps
    ''' the system default printer. DoNotResetVars keeps values collected by earlier calls and only
    ''' refreshes "Now", which lets "?name" prompts be skipped on later runs. doNotShowStatusDialog
    ''' swaps in a StandardPrintController, which has no progress window. A null layout or an empty
    ''' or unset label list makes the call do nothing.
    ''' </summary>
    Public Sub PrintLabels(ByVal Printer As String, ByVal LabelLayout As LabelLayout, ByVal Preview As Boolean, Optional ByVal DoNotResetVars As Boolean = False, Optional doNotShowStatusDialog As Boolean = False)
        If LabelLayout IsNot Nothing AndAlso mArticleLabels IsNot Nothing AndAlso mArticleLabels.Count > 0 Then
            mPrintDocument = New Printing.PrintDocument
            If doNotShowStatusDialog Then
                mPrintDocument.PrintController = New StandardPrintController()
            End If
            ' The printer name is only assigned when one is given. An unknown name leaves
            ' PrinterSettings invalid, and the check that follows turns that into a
            ' WarningException.
            If Printer <> String.Empty Then
                mPrintDocument.PrinterSettings.PrinterName = Printer
            End If
            If Not mPrintDocument.PrinterSettings.IsValid Then
                Throw New ComponentModel.WarningException("Ugyldig skriver")
            End If
            If mProperties Is Nothing Then
                mProperties = ObjectBase.GetItemProperties(GetType(Article))
            End If
            If mSetup Is Nothing Then
                mSetup = New Setup
            End If
            mLabelLayout = LabelLayout
            mMultiPage = LabelLayout.MultiPage
            ' The multi-page handler tiles a grid of labels onto each sheet. The single handler
            ' draws one label at the page origin.
            If LabelLayout.MultiPage Then
                AddHandler mPrintDocument.PrintPage, AddressOf PrintMultiPage
            Else
                AddHandler mPrintDocument.PrintPage, AddressOf PrintPage
            End If
            ' BeginPrint only acts when mMultiPage is set. That flag can still change further
            ' down, before printing starts.
            AddHandler mPrintDocument.BeginPrint, AddressOf BeginPrint
            mPrintDocument.DocumentName = LabelLayout.Name
            ' PaperSize takes hundredths of an inch, and one hundredth of an inch is 0.254 mm, so
            ' millimetres are divided by 0.254. For example, a 40 x 27 mm layout becomes 40/0.254
            ' = 157.48 → 157 by 27/0.254 = 106.3 → 106. The same factor converts every field
            ' coordinate in DrawFields.
            Dim ps As New System.Drawing.Printing.PaperSize("Custom", Math.Round(LabelLayout.Width / 0.254), Math.Round(LabelLayout.Height / 0.254))
            mPrintDocument.DefaultPageSettings.PaperSize = ps
            mPrintDocument.DefaultPageSettings.Landscape = LabelLayout.Landscape
            ' Rebuilt on each call from the current layout, so every font and colour its fields
            ' name is available during drawing.
            mFonts = New Dictionary(Of String, Font)
            mBrushes = New Dictionary(Of Integer, Brush)
            For Each l In LabelLayout.LabelLayoutFields
                ' Font names starting with "#" are render modes such as "#Code128", "#Qr" or
                ' "#More+", not real fonts, so no Font is created for them.
                If Not l.FontName.StartsWith("#") AndAlso Not mFonts.ContainsKey(l.FontName & "." & l.Size & "." & l.FontStyle) Then
                    mFonts.Add(l.FontName & "." & l.Size & "." & l.FontStyle, New Font(l.FontName, l.Size, l.FontStyle))
                End If
                If Not mBrushes.ContainsKey(l.Color.ToArgb) Then
                    mBrushes.Add(l.Color.ToArgb, New SolidBrush(l.Color))
                End If
            Next
            ' When the printer cannot print several copies, the copies are produced as separate
            ' pages instead. With a non-multi-page layout this still uses PrintPage, but
            ' HasMorePages then returns True until every copy, variant and label has been drawn,
            ' one per page.
            If mPrintDocument.PrinterSettings.MaximumCopies < 2 Then
                mMultiPage = True
            End If
            ' A fresh dictionary discards all prompted values, so every "?" field asks again.
            If Not DoNotResetVars Then
                Vars = New Dictionary(Of String, KeyValuePair(Of Type, Object))
                Vars.Add("Now", New KeyValuePair(Of Type, Object)(GetType(Date), Now))
            Else
                ' Assigning through the indexer adds "Now" if it is missing or replaces it, and
                ' leaves other entries unchanged.
                Vars("Now") = New KeyValuePair(Of Type, Object)(GetType(Date), Now)
            End If
            ' One document run covers all labels. BeginPrint positions the cursor at the first
            ' label with a positive Count, and HasMorePages walks the rest.
            If mMultiPage Then
                If Preview Then
                    Using frm As New PrintPreviewDialog
                        frm.Width = 800
                        ' Sizes the preview to the screen's working area minus 150 pixels, with a
                        ' fixed width of 800.
                        frm.Height = My.Computer.Screen.WorkingArea.Height - 150
                        frm.Name = LabelLayout.Name
                        frm.UseAntiAlias = True
                        frm.Document = mPrintDocument
                        frm.ShowDialog()
                    End Using
                Else
                    mPrintDocument.Print()
                    Return
                End If
            Else
                ' Per-label jobs: this loop sets the cursor itself, and each Print or preview
                ' renders exactly one page, because HasMorePages returns False when mMultiPage is
                ' off.
                mCurrentLabel = 0
                While mCurrentLabel < mArticleLabels.Count
                    ' Labels with Count zero or less are skipped, not printed.
                    If mArticleLabels(mCurrentLabel).Count > 0 Then
                        mCurrentSize = 0
                        ' The printer repeats the single page. A label with Count 3 yields one
                        ' page printed three times.
                        mPrintDocument.PrinterSettings.Copies = mArticleLabels(mCurrentLabel).Count
                        ' With PrintSizeColor.All, one job runs per size/colour variant of the
                        ' article, and mCurrentSize selects the variant the getters read. An
                        ' article with no SizeColors prints nothing for that label.
                        If mArticleLabels(mCurrentLabel).PrintSizeColor = PrintSizeColor.All Then
                            While mCurrentSize < mArticleLabels(mCurrentLabel).Article.SizeColors.Count
                                If Preview Then
                                    Using frm As New PrintPreviewDialog
                                        frm.Width = 800
                                        frm.Height = My.Computer.Screen.WorkingArea.Height - 150
                                        frm.Name = LabelLayout.Name
                                        frm.UseAntiAlias = True
                                        frm.Document = mPrintDocument
                                        frm.ShowDialog()
                                    End Using
                                Else
                                    ' Each Print call raises BeginPrint, which does nothing here
                                    ' because mMultiPage is off, and then PrintPage once.
                                    mPrintDocument.Print()
                                End If
                                mCurrentSize += 1
                            End While
                        Else
                            ' The other PrintSizeColor values print only the variant at index 0,
                            ' because mCurrentSize was reset just above.
                            If Preview Then
                                Using frm As New PrintPreviewDialog
                                    frm.Width = 800
                                    frm.Height = My.Computer.Screen.WorkingArea.Height - 150
                                    frm.Name = LabelLayout.Name
                                    frm.UseAntiAlias = True
                                    frm.Document = mPrintDocument
                                    frm.ShowDialog()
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
    ''' Runs at the start of each print or preview run. Previewing and then printing from the
    ''' preview dialog therefore start again from the first label. For real printing it zeroes the
    ''' margins and moves the origin to them, so layout coordinates are measured from the page
    ''' corner, not from the printer's printable area.
    ''' </summary>
    Private Sub BeginPrint(sender As Object, e As PrintEventArgs)
        If mMultiPage Then
            If Not mPrintDocument.PrintController.IsPreview Then
                mPrintDocument.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
                mPrintDocument.OriginAtMargins = True
            End If
            mCurrentLabel = 0
            mCurrentSize = 0
            mCurrentCopy = 0
            ' Skips leading labels with no copies. If none remain, the run is cancelled, so
            ' PrintPage never reads past the end of the list.
            While mCurrentLabel < mArticleLabels.Count AndAlso mArticleLabels(mCurrentLabel).Count <= 0
                mCurrentLabel += 1
            End While
            If Not mCurrentLabel < mArticleLabels.Count Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a field is drawn. An empty RuleField1 means no rule, so the result is True.
    ''' Each operand is either a literal after "=", a variable after "%" (read through GetVariable),
    ''' or an Article property found by name, ignoring case. The operands are Objects, so the
    ''' operators are late-bound and the result depends on the runtime types of both operands. An
    ''' operator value not listed in the Select also gives True.
    ''' </summary>
    Private Function CheckRule(ByVal l As LabelLayoutField) As Boolean
        If l.RuleField1 <> String.Empty Then
            Dim Value1 As Object
            ' RuleField1 is known to be non-empty here, so reading its first character is safe.
            If l.RuleField1(0) = "=" Then
                Value1 = l.RuleField1.Substring(1)
            ElseIf l.RuleField1(0) = "%" Then
                Value1 = GetVariable(l.RuleField1)
            Else
                ' The name must match an Article property. Otherwise Find returns Nothing and
                ' GetValue cannot be called on it.
                Value1 = mProperties.Find(l.RuleField1, True).GetValue(mArticleLabels(mCurrentLabel).Article)
            End If
            Dim Value2 As Object
            ' Once RuleField1 is set, RuleField2 must be non-empty too, because its first
            ' character is read without a check.
            If l.RuleField2(0) = "=" Then
                Value2 = l.RuleField2.Substring(1)
            ElseIf l.RuleField2(0) = "%" Then
                Value2 = GetVariable(l.RuleField2)
            Else
                Value2 = mProperties.Find(l.RuleField2, True).GetValue(mArticleLabels(mCurrentLabel).Article)
            End If
            Select Case l.RuleOperator
                Case RuleOperator.eq
                    If Value1 = Value2 Then
                        Return True
                    Else
                        Return False
                    End If
                Case RuleOperator.nq
                    If Value1 = Value2 Then
                        Return False
                    Else
                        Return True
                    End If
                Case RuleOperator.lt
                    If Value1 < Value2 Then
                        Return True
                    Else
                        Return False
                    End If
                Case RuleOperator.gt
                    If Value1 > Value2 Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resolves "%Name", or a date offset such as "%Name+3d" or "%Name-%other" followed by a unit
    ''' letter. The text is split on "+" (ChrW(43)) first, then on "-" (ChrW(45)), and Multiply
    ''' holds the sign. It stays 0 when neither character is present. Only the first two parts are
    ''' used. Example: "%Now+%dagerd" splits into "%Now" and "%dagerd". "dager" (with the leading
    ''' "%" and the trailing unit removed) is looked up in Vars for the count, and "d" adds that
    ''' many days to Vars("Now").
    ''' </summary>
    Private Function GetVariable(ByVal field As String) As Object
        Dim fields() As String
        Dim Multiply As Integer
        If field.Contains(ChrW(43)) Then
            fields = field.Split(ChrW(43))
            Multiply = 1
        ElseIf field.Contains(ChrW(45)) Then
            fields = field.Split(ChrW(45))
            Multiply = -1
        Else
            fields = {field}
        End If
        ' The first part without its "%" is the variable name. An unknown name gives Nothing,
        ' which DrawFields treats as "draw nothing".
        If Vars.ContainsKey(fields(0).Substring(1)) Then
            ' Offsets apply only to Date variables that have a sign. Any other variable, or a date
            ' with no offset, returns its stored value unchanged.
            If Vars(fields(0).Substring(1)).Key Is GetType(Date) AndAlso Multiply <> 0 Then
                Dim Count As Decimal
                ' A "%" count must name an existing variable once its first and last characters
                ' are removed. Otherwise the whole part minus its unit letter is parsed as a
                ' number.
                If fields(1).StartsWith("%") AndAlso Vars.ContainsKey(fields(1).Substring(1, fields(1).Length - 2)) Then
                    Count = Vars(fields(1).Substring(1, fields(1).Length - 2)).Value
                Else
                    ' Parsing uses the current culture. A failed parse leaves Count at 0, and the
                    ' date is then returned without an offset.
                    Decimal.TryParse(fields(1).Substring(0, fields(1).Length - 1), Count)
                End If
                If Count <> 0 Then
                    Dim d As Date = Vars(fields(0).Substring(1)).Value
                    ' The last character picks the unit. Case matters for "m" (minutes) versus "M"
                    ' (months), and days need lowercase "d". An unrecognised letter returns the
                    ' date unchanged.
                    Select Case fields(1)(fields(1).Length - 1)
                        Case "H", "h"
                            Return d.AddHours(Count * Multiply)
                        Case "m"
                            Return d.AddMinutes(Count * Multiply)
                        Case "M"
                            Return d.AddMonths(Count * Multiply)
                        Case "Y", "y"
                            Return d.AddYears(Count * Multiply)
                        ' Working days: the date moves one day at a time and jumps over weekends.
                        ' Forward, Friday plus 1 lands on Saturday, which moves on to Monday.
                        ' Backward, Monday minus 1 lands on Sunday, which moves back two days to
                        ' Friday. The loop runs once per whole unit of Count.
                        Case "W", "w"
                            If Multiply = 1 Then
                                For i As Integer = 1 To Count
                                    d = d.AddDays(1)
                                    If d.DayOfWeek = DayOfWeek.Saturday Then
                                        d = d.AddDays(2)
                                    ElseIf d.DayOfWeek = DayOfWeek.Sunday Then
                                        d = d.AddDays(1)
                                    End If
                                Next
                            Else
                                For i As Integer = 1 To Count
                                    d = d.AddDays(-1)
                                    If d.DayOfWeek = DayOfWeek.Saturday Then
                                        d = d.AddDays(-1)
                                    ElseIf d.DayOfWeek = DayOfWeek.Sunday Then
                                        d = d.AddDays(-2)
                                    End If
                                Next
                            End If
                            Return d
                        Case "d"
                            Return d.AddDays(Count * Multiply)
                        Case Else
                            Return Vars(fields(0).Substring(1)).Value
                    End Select
                Else
                    Return Vars(fields(0).Substring(1)).Value
                End If
            Else
                Return Vars(fields(0).Substring(1)).Value
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads property p from the runtime type of o, so it also works for the extra-info objects and
    ''' for Setup. The value is converted to type t with Convert.ChangeType in the current culture.
    ''' A missing property raises ArgumentException, and o must not be Nothing because its type is
    ''' read first.
    ''' </summary>
    Private Function GetPropertyValue(p As String, o As IObjectBase, t As Type)
        Dim pd As System.ComponentModel.PropertyDescriptor = ObjectBase.GetItemProperties(o.GetType).Find(p, True)
        If pd IsNot Nothing Then
            Return Convert.ChangeType(pd.GetValue(o), t)
        Else
            Throw New ArgumentException(String.Format("Cannot find property {0}", p))
        End If
    End Function

    ''' <summary>
    ''' Resolves one operand of a "?" expression and converts it to type t. "=" constants and "%"
    ''' variables are converted with the invariant culture, so "=1.5" always means one and a half.
    ''' The prefix tests are lower-cased, and the lengths 14 and 7 cut off "#externaldata." and
    ''' "#setup.". Any other text is taken as an Article property name.
    ''' </summary>
    Private Function GetFieldVariableOrConstant(value As String, a As ArticleLabel, t As Type) As Object
        If value.StartsWith("=") Then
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
    ''' Renders every field of mLabelLayout for the label under the cursor, offset by left and top
    ''' (millimetres of the cell origin). Fields run in list order. That order matters, because
    ''' fields whose font is "#More" or "#More+" only append their text to s, and the next normally
    ''' drawn field prints that text in front of its own. Example: "#ArticleNo" (#More+), then "=/"
    ''' (#More+), then "SupplierArticleNo" drawn normally, gives "1234 / " followed by the supplier
    ''' number.
    ''' </summary>
    Private Sub DrawFields(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal left As Single, ByVal top As Single)
        Dim f As String
        Dim s As String = String.Empty
        For Each l In mLabelLayout.LabelLayoutFields
            If CheckRule(l) Then
                Dim value As Object = Nothing
                ' Built-in names are matched after removing the "#" and lower-casing, so
                ' "#Articleno" and "#ArticleNo" are the same field.
                If l.Field.StartsWith("#") Then
                    f = l.Field.Substring(1).ToLower
                    Select Case f
                        Case "description"
                            ' The variant index is passed through, so PrintSizeColor.All jobs show
                            ' each variant's own description, colour, size, article number and
                            ' barcode.
                            value = mArticleLabels(mCurrentLabel).GetDescription(mCurrentSize)
                        Case "color"
                            value = mArticleLabels(mCurrentLabel).GetColor(mCurrentSize)
                        Case "size"
                            value = mArticleLabels(mCurrentLabel).GetSize(mCurrentSize)
                        Case "articleno"
                            value = mArticleLabels(mCurrentLabel).GetArticleNo(mCurrentSize)
                        Case "alternativeprice2"
                            ' Both price fields read the shared net-price setting from Setup
                            ' instead of per-label settings.
                            value = mArticleLabels(mCurrentLabel).GetAlternativePrice2(Setup.SharedLabelsWithNetPrice)
                        Case "eanno"
                            value = mArticleLabels(mCurrentLabel).GetBarCode(mCurrentSize)
                        Case "price"
                            value = mArticleLabels(mCurrentLabel).GetPrice(Setup.SharedLabelsWithNetPrice)
                        Case "count"
                            value = mArticleLabels(mCurrentLabel).Count
                        Case "now"
                            ' Uses the clock at the moment of drawing, not the "Now" entry in
                            ' Vars. Layouts that should show a prompted or adjusted date use
                            ' "%Now" instead.
                            value = Now
                        Case "line"
                            ' Shapes are drawn immediately and leave value at Nothing, so the rest
                            ' of the pipeline skips them and any pending "#More" text stays
                            ' pending. Left, Top, Right and Bottom are converted from millimetres,
                            ' but l.Size is used directly as the pen width.
                            e.Graphics.DrawLine(New Pen(l.Color, l.Size), (left + l.Left) / 0.254F, (top + l.Top) / 0.254F, (left + l.Right) / 0.254F, (top + l.Bottom) / 0.254F)
                        Case "fillrectangle"
                            ' Right and Bottom are absolute positions inside the label, not sizes,
                            ' so width is Right minus Left. A 0..40 by 0..6 mm header becomes
                            ' about 157.5 by 23.6 hundredths of an inch.
                            e.Graphics.FillRectangle(mBrushes(l.Color.ToArgb), (left + l.Left) / 0.254F, (top + l.Top) / 0.254F, (l.Right - l.Left) / 0.254F, (l.Bottom - l.Top) / 0.254F)
                        Case "rectangle"
                            e.Graphics.DrawRectangle(New Pen(l.Color, l.Size), (left + l.Left) / 0.254F, (top + l.Top) / 0.254F, (l.Right - l.Left) / 0.254F, (l.Bottom - l.Top) / 0.254F)
                        Case "mod10"
                            ' Check digits are computed over s, the "#More" text collected so far.
                            ' A check-digit field must therefore follow the fields whose text it
                            ' covers, and s is not cleared here.
                            value = PrintInvoice.CheckDigit10(s)
                        Case "mod11"
                            value = PrintInvoice.CheckDigit11(s)
                        Case "mod10ean"
                            value = Ean.CheckDigit(s)
                        ' An empty or blank shop URL is replaced by a text value, so the field
                        ' prints that text instead of a code.
                        Case "webshopqr"
                            Dim QRCodeGenerator As New QrCode
                            Dim url As String = WebShop.getArticleURL(mArticleLabels(mCurrentLabel).Article.ID)
                            If String.IsNullOrWhiteSpace(url) Then
                                value = "Ugyldig URL"
                            Else
                                ' The bitmap becomes the value and goes through the image branch
                                ' below, which scales it to fit the field box.
                                Dim b As System.Drawing.Bitmap = QRCodeGenerator.Encode(url, 1, 0)
                                Dim r As Single = 21.166666F
                                b.SetResolution(r, r)
                                value = b
                            End If
                        Case "articleqr"
                            Dim QRCodeGenerator As New QrCode
                            ' The QR payload is a URL query containing an encrypted, URL-encoded,
                            ' tab-separated string made of setup identifiers, the server and
                            ' database name, and the label's article number.
                            Dim b As System.Drawing.Bitmap = QRCodeGenerator.Encode("http://shop.example/showarticle.aspx?code=" & System.Web.HttpUtility.UrlEncode(Encrypting.Encrypt(Setup.SharedLicenceNo & vbTab & Database.GetServerAndDbName() & vbTab & Setup.SharedName & vbTab & Setup.SharedName2 & vbCr & mArticleLabels(mCurrentLabel).ArticleNo, "ENCRYPTION_KEY")), 1, 0)
                            Dim r As Single = 21.166666F
                            b.SetResolution(r, r)
                            value = b
                        Case Else
                            ' "#ExternalData.OrderLinesAll.<Property>" (the prefix is 28
                            ' characters) joins one OrderLine property across all lines of an
                            ' order, with l.Format as the separator. The extra info may be an
                            ' Order itself or an OrderLine, whose Order is used. The joined value
                            ' is a String, so the format step later leaves it as it is.
                            If l.Field.ToLower.StartsWith("#externaldata.orderlinesall.") Then
                                Dim o As Order = TryCast(mArticleLabels(mCurrentLabel).GetExtraInfo, Order)
                                If o Is Nothing Then
                                    Dim ol As OrderLine = TryCast(mArticleLabels(mCurrentLabel).GetExtraInfo, OrderLine)
                                    If ol IsNot Nothing Then
                                        o = ol.Order
                                    End If
                                End If
                                If o IsNot Nothing Then
                                    Dim pd_ As ComponentModel.PropertyDescriptor = ObjectBase.GetItemProperties(GetType(OrderLine)).Find(l.Field.Substring(28), True)
                                    If pd_ IsNot Nothing Then
                                        Dim l_ As New List(Of String)
                                        For Each ol_ As OrderLine In o.OrderLines
                                            ' Blank values are skipped, so empty lines add no
                                            ' extra separators.
                                            If Not String.IsNullOrWhiteSpace(pd_.GetValue(ol_)) Then
                                                l_.Add(pd_.GetValue(ol_))
                                            End If
                                        Next
                                        If l_.Count > 0 Then
                                            value = Join(l_.ToArray, l.Format)
                                        Else
                                            value = String.Empty
                                        End If
                                    Else
                                        value = String.Empty
                                    End If
                                Else
                                    value = String.Empty
                                End If
                            Else
                                If l.Field.ToLower.StartsWith("#externaldata.") Then
                                    ' Looks the property up on the runtime type of the label's
                                    ' extra-info object. A missing property or a Nothing value
                                    ' becomes an empty string.
                                    Dim pd As System.ComponentModel.PropertyDescriptor = ObjectBase.GetItemProperties(mArticleLabels(mCurrentLabel).GetExtraInfo.GetType).Find(l.Field.Substring(14), True)
                                    If pd IsNot Nothing Then
                                        value = pd.GetValue(mArticleLabels(mCurrentLabel).GetExtraInfo)
                                        If value Is Nothing Then
                                            value = String.Empty
                                        End If
                                    Else
                                        value = String.Empty
                                    End If
                                ElseIf l.Field.ToLower.StartsWith("#setup.") Then
                                    Dim pd As System.ComponentModel.PropertyDescriptor = ObjectBase.GetItemProperties(GetType(Setup)).Find(l.Field.Substring(7), True)
                                    If pd IsNot Nothing Then
                                        value = pd.GetValue(mSetup)
                                        If value Is Nothing Then
                                            value = String.Empty
                                        End If
                                    Else
                                        value = String.Empty
                                    End If
                                Else
                                    value = String.Empty
                                End If
                            End If

                    End Select
                ElseIf l.Field.StartsWith("=") Then
                    ' A bare "=" gives an empty string. This lets a field print only the collected
                    ' "#More" text in its own box, as the name-and-price A4 layout does.
                    value = l.Field.Substring(1)
                ElseIf l.Field.StartsWith("?") Then
                    ' Prompt fields have the form "?type,name[,prompt]". A name starting with "?"
                    ' is only asked for when unset. A name starting with "=" prefills the prompt
                    ' from an existing variable. A name starting with "%" computes the value from
                    ' the third part instead of asking. These fields never draw anything. They
                    ' store into Vars and continue with the next field.
                    Dim v() As String = l.Field.Split(New Char() {","c})
                    If v(1).StartsWith("?") Then
                        v(1) = v(1).Substring(1)
                        ' This is how a run with DoNotResetVars avoids asking again for values
                        ' gathered earlier.
                        If Vars.ContainsKey(v(1)) Then Continue For
                    End If
                    ' Without a third part, a default prompt text containing the variable name is
                    ' added.
                    If v.Length < 3 Then
                        ReDim Preserve v(2)
                        v(2) = String.Format("Angi verdi for {0}", v(1))
                    End If
                    Dim ea As ValueWantedEventArgs
                    ' The type word picks the default value and the ValueType handed to the
                    ' ValueWanted handler. Unknown words fall back to String.
                    Select Case v(0)
                        Case "?date"
                            ea = New ValueWantedEventArgs(v(2), Now, GetType(Date), String.Empty)
                        Case "?decimal"
                            ea = New ValueWantedEventArgs(v(2), 0, GetType(Decimal), String.Empty)
                        Case "?integer"
                            ea = New ValueWantedEventArgs(v(2), 0, GetType(Integer), String.Empty)
                        Case "?boolean"
                            ea = New ValueWantedEventArgs(v(2), False, GetType(Boolean), String.Empty)
                        Case "?weight"
                            ea = New ValueWantedEventArgs(v(2), 0, GetType(Weight), String.Empty)
                        Case Else
                            ea = New ValueWantedEventArgs(v(2), String.Empty, GetType(String), String.Empty)
                    End Select
                    If v(1).StartsWith("=") Then
                        v(1) = v(1).Substring(1)
                        ' Prefilling only takes effect when the variable already exists. Otherwise
                        ' the type's default value stays.
                        If Vars.ContainsKey(v(1)) Then
                            ea.value = Vars(v(1)).Value
                        End If
                    End If
                    If v(1).StartsWith("%") Then
                        Try
                            v(1) = v(1).Substring(1)
                            ' The third part is evaluated as at most one binary operation, tested
                            ' in the order "*", "/", "+", "-" (ChrW 42, 47, 43, 45). Its two
                            ' operands go through GetFieldVariableOrConstant as Decimals. For
                            ' example "=2*Price" gives 2 times the article's Price. Operands
                            ' cannot themselves contain these characters, because the text is
                            ' split on them.
                            If v(2).Contains(ChrW(42)) Then
                                Dim a() As String = v(2).Split(ChrW(42))
                                ea.value = GetFieldVariableOrConstant(a(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) * GetFieldVariableOrConstant(a(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
                            ElseIf v(2).Contains(ChrW(47)) Then
                                Dim a() As String = v(2).Split(ChrW(47))
                                ea.value = GetFieldVariableOrConstant(a(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) / GetFieldVariableOrConstant(a(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
                            ElseIf v(2).Contains(ChrW(43)) Then
                                Dim a() As String = v(2).Split(ChrW(43))
                                ea.value = GetFieldVariableOrConstant(a(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) + GetFieldVariableOrConstant(a(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
                            ElseIf v(2).Contains(ChrW(45)) Then
                                Dim a() As String = v(2).Split(ChrW(45))
                                ea.value = GetFieldVariableOrConstant(a(0), mArticleLabels(mCurrentLabel), GetType(Decimal)) - GetFieldVariableOrConstant(a(1), mArticleLabels(mCurrentLabel), GetType(Decimal))
                            Else
                                ' Without an operator, the single operand is converted straight to
                                ' the prompt's value type.
                                ea.value = GetFieldVariableOrConstant(v(2), mArticleLabels(mCurrentLabel), ea.ValueType)
                            End If
                        Catch ex As Exception
                            ' Any failure while resolving or converting the expression falls back
                            ' to asking the user.
                            UserInput.RaiseValueWanted(Me, ea)
                        End Try
                    Else
                        UserInput.RaiseValueWanted(Me, ea)
                    End If
                    ' Stored under the name with its prefix removed. Later fields refer to it as
                    ' "%name", and a repeated "?" field overwrites it.
                    Vars(v(1)) = New KeyValuePair(Of Type, Object)(ea.ValueType, ea.value)
                    Continue For
                ElseIf l.Field.StartsWith("%") Then
                    ' Shows a variable, optionally offset by a date unit. See GetVariable.
                    value = GetVariable(l.Field)
                Else
                    ' Any other text is an Article property name. An unknown name leaves value at
                    ' Nothing, so the field is skipped completely and does not flush pending
                    ' "#More" text.
                    Dim pd As System.ComponentModel.PropertyDescriptor = mProperties.Find(l.Field, True)
                    If pd IsNot Nothing Then
                        value = pd.GetValue(mArticleLabels(mCurrentLabel).Article)
                    End If
                End If
                If value IsNot Nothing Then
                    ' Fits the image into the field box without distortion and centres it on the
                    ' axis that has room left. Example: a 40 x 20 mm box and a square image give
                    ' ratio 1 < 2, so it is drawn 20 mm wide, 10 mm in from the left. A 20 x 40 mm
                    ' box gives 1 ≥ 0.5, so it is drawn 20 mm tall, 10 mm down.
                    If TypeOf (value) Is Image Then
                        ' Bildet legges i sentrum av feltet og skaleres slik at det passer i feltet.
                        Dim ratio As Single = value.Width / value.Height
                        If ratio < (l.Right - l.Left) / (l.Bottom - l.Top) Then
                            Dim w_ As Single = (l.Bottom - l.Top) * ratio
                            Dim w As Single = (l.Right - l.Left) - w_
                            e.Graphics.DrawImage(value, New RectangleF((left + l.Left + (w / 2)) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left - w) / 0.254, (l.Bottom - l.Top) / 0.254))
                        Else
                            Dim h_ As Single = (l.Right - l.Left) / ratio
                            Dim h As Single = (l.Bottom - l.Top) - h_
                            e.Graphics.DrawImage(value, New RectangleF((left + l.Left) / 0.254, (top + l.Top + (h / 2)) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top - h) / 0.254))
                        End If
                    Else
                        ' Strings are never reformatted, which lets a layout reuse Format as a
                        ' separator in the order-lines case. Other values go through Visual Basic
                        ' Format with codes such as "c", "n", "d" or "dd.MM".
                        If l.Format <> String.Empty Then
                            If TypeOf (value) Is String Then
                                f = value
                            Else
                                f = Format(value, l.Format)
                            End If
                        Else
                            f = value.ToString
                        End If
                        ' Keeps only the SplitField-th piece, counting from 1. If there are fewer
                        ' pieces, the whole text is kept.
                        If l.SplitField > 0 AndAlso l.SplitString <> String.Empty Then
                            Dim tmp() As String = f.Split(l.SplitString)
                            If tmp.Length >= l.SplitField Then
                                f = tmp(l.SplitField - 1)
                            End If
                        End If
                        ' Example: with total length 6 and "0" padding, LeftClip turns "42" into
                        ' "000042" and "1234567" into "123456", because the clip keeps the first
                        ' characters. RightClip with length 4 turns "012" into "0120". Plain Left
                        ' and Right only pad, so longer text is left as it is.
                        If l.TotalLength > 0 AndAlso l.Padding > 0 Then
                            Select Case l.Padding
                                Case PaddingEnum.Left
                                    f = f.PadLeft(l.TotalLength, l.PaddingChar)
                                Case PaddingEnum.LeftClip
                                    f = f.PadLeft(l.TotalLength, l.PaddingChar).Substring(0, l.TotalLength)
                                Case PaddingEnum.Right
                                    f = f.PadRight(l.TotalLength, l.PaddingChar)
                                Case PaddingEnum.RightClip
                                    f = f.PadRight(l.TotalLength, l.PaddingChar).Substring(0, l.TotalLength)
                            End Select
                        End If
                        ' The font name is compared in lower case, so "#more" and "#More" match.
                        ' "#More+" adds a space after the text. The formatting and padding of this
                        ' field are applied before its text is appended.
                        If l.FontName.ToLower.StartsWith("#more") Then
                            If l.FontName.ToLower = "#more+" Then
                                s = s & f & ChrW(32)
                            Else
                                s = s & f
                            End If
                        Else
                            ' The pending text goes in front of this field's own text, and the
                            ' buffer is emptied so it prints only once.
                            If s <> String.Empty Then
                                f = s & f
                                s = String.Empty
                            End If
                            ' Other "#" fonts render codes. Only String, Decimal or Integer values
                            ' are encoded. A Date, for example, produces nothing, and an unknown
                            ' code name draws nothing either.
                            If l.FontName.StartsWith("#") Then
                                Dim ln As String = l.FontName.Substring(1).ToLower
                                If TypeOf (value) Is String OrElse TypeOf (value) Is Decimal OrElse TypeOf (value) Is Integer Then
                                    Select Case ln
                                        ' Encodes the final text, including any "#More" prefix,
                                        ' and fits the QR image into the field box the same way as
                                        ' images.
                                        Case "qr"
                                            Dim QRCodeGenerator As New QrCode
                                            Dim b As System.Drawing.Bitmap = QRCodeGenerator.Encode(f, 1, 0)
                                            Dim r As Single = 21.166666F
                                            b.SetResolution(r, r)
                                            Dim ratio As Single = b.Width / b.Height
                                            If ratio < (l.Right - l.Left) / (l.Bottom - l.Top) Then
                                                Dim w_ As Single = (l.Bottom - l.Top) * ratio
                                                Dim w As Single = (l.Right - l.Left) - w_
                                                e.Graphics.DrawImage(b, New RectangleF((left + l.Left + (w / 2)) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left - w) / 0.254, (l.Bottom - l.Top) / 0.254))
                                            Else
                                                Dim h_ As Single = (l.Right - l.Left) / ratio
                                                Dim h As Single = (l.Bottom - l.Top) - h_
                                                e.Graphics.DrawImage(b, New RectangleF((left + l.Left) / 0.254, (top + l.Top + (h / 2)) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top - h) / 0.254))
                                            End If
                                        Case "code128"
' Jump target for the EAN-13 fallback below. On custom printer resolutions that are not a multiple
' of 100 dpi, the bitmap is built at an integer scale of DpiX/100 (203 dpi gives 2.03 → 2) and
' tagged with the device dpi. Otherwise scale 2 at 200 dpi is used.
case_code128:
                                            Dim scale As Integer
                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                scale = e.Graphics.DpiX / 100
                                                Dim b As Bitmap = Code128.GetCode128(f, l.Size, scale, False, False)
                                                b.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                If l.Vertical Then
                                                    b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                End If
                                                ' The position is converted to hundredths of an
                                                ' inch, rounded to whole units, and multiplied by
                                                ' 100/DpiX × scale. At 203 dpi and scale 2, 3 mm →
                                                ' 12 → about 11.8 hundredths of an inch.
                                                e.Graphics.DrawImage(b, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * scale, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * scale))
                                            Else
                                                scale = 2
                                                Dim b As Bitmap = Code128.GetCode128(f, l.Size, scale, False, False)
                                                b.SetResolution(200, 200)
                                                If l.Vertical Then
                                                    b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                End If
                                                e.Graphics.DrawImage(b, (left + l.Left) / 0.254F, (top + l.Top) / 0.254F)
                                            End If
                                        Case "smallcode128"
                                            Dim scale As Integer
                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                scale = e.Graphics.DpiX / 100
                                                ' The small variant passes half the scale (2 → 1 at
                                                ' 203 dpi), or scale 1 at 200 dpi, which makes the
                                                ' code narrower than "#Code128". The position is
                                                ' still computed with the full scale.
                                                Dim b As Bitmap = Code128.GetCode128(f, l.Size, scale / 2, False, False)
                                                b.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                If l.Vertical Then
                                                    b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                End If
                                                e.Graphics.DrawImage(b, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * scale, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * scale))
                                            Else
                                                scale = 1
                                                Dim b As Bitmap = Code128.GetCode128(f, l.Size, scale, False, False)
                                                b.SetResolution(200, 200)
                                                If l.Vertical Then
                                                    b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                End If
                                                e.Graphics.DrawImage(b, (left + l.Left) / 0.254F, (top + l.Top) / 0.254F)
                                            End If
                                        Case "ean13"
                                            ' Only values that pass the GTIN-13 check are drawn as
                                            ' EAN-13. Anything else jumps to the Code 128 branch,
                                            ' so an invalid EAN number still prints as a barcode.
                                            If Ean.IsGTIN13(f) Then
                                                Dim scale As Integer
                                                If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                    scale = e.Graphics.DpiX / 100
                                                    Dim b As Bitmap = Ean.GetEan13(f, l.Size, scale)
                                                    b.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                    If l.Vertical Then
                                                        b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                    End If
                                                    e.Graphics.DrawImage(b, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * scale, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * scale))
                                                Else
                                                    scale = 2
                                                    Dim b As Bitmap = Ean.GetEan13(f, l.Size, scale)
                                                    b.SetResolution(200, 200)
                                                    If l.Vertical Then
                                                        b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                    End If
                                                    e.Graphics.DrawImage(b, (left + l.Left) / 0.254F, (top + l.Top) / 0.254F)
                                                End If
                                            Else
                                                GoTo case_code128
                                            End If
                                        Case "interleaved2of5"
                                            ' Uses the same two resolution modes as Code 128. The
                                            ' digits are not validated here.
                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                Dim scale As Integer = e.Graphics.DpiX / 100
                                                Dim b As Bitmap = Interleaved2of5.Get2of5(f, l.Size, scale)
                                                b.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                If l.Vertical Then
                                                    b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                End If
                                                e.Graphics.DrawImage(b, New PointF(100.0F / e.Graphics.DpiX * CInt((left + l.Left) / 0.254) * scale, 100.0F / e.Graphics.DpiY * CInt((top + l.Top) / 0.254) * scale))
                                            Else
                                                Dim scale As Integer = 2
                                                Dim b As Bitmap = Interleaved2of5.Get2of5(f, l.Size, scale)
                                                b.SetResolution(200, 200)
                                                If l.Vertical Then
                                                    b.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                                End If
                                                e.Graphics.DrawImage(b, (left + l.Left) / 0.254F, (top + l.Top) / 0.254F)
                                            End If
                                    End Select
                                End If
                            Else
                                ' Text placement depends on the box. With Right 0 the text is
                                ' anchored at Left/Top, and alignment is relative to that point.
                                ' With Bottom 0 it wraps to the box width and takes the measured
                                ' height. With both set it is drawn into the fixed box. Vertical
                                ' fields combine vertical and right-to-left flags.
                                mStringAlignment.Alignment = l.Align
                                If l.Vertical Then
                                    mStringAlignment.FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.DirectionVertical
                                Else
                                    mStringAlignment.FormatFlags = 0
                                End If
                                If l.Right = 0 Then
                                    e.Graphics.DrawString(f, mFonts(l.FontName & "." & l.Size & "." & l.FontStyle), mBrushes(l.Color.ToArgb), (left + l.Left) / 0.254, (top + l.Top) / 0.254, mStringAlignment)
                                ElseIf l.Bottom = 0 Then
                                    Dim sz As SizeF = e.Graphics.MeasureString(f, mFonts(l.FontName & "." & l.Size & "." & l.FontStyle), (l.Right - l.Left) / 0.254)
                                    e.Graphics.DrawString(f, mFonts(l.FontName & "." & l.Size & "." & l.FontStyle), mBrushes(l.Color.ToArgb), New Rectangle((left + l.Left) / 0.254, (top + l.Top) / 0.254, sz.Width, sz.Height), mStringAlignment)
                                Else
                                    e.Graphics.DrawString(f, mFonts(l.FontName & "." & l.Size & "." & l.FontStyle), mBrushes(l.Color.ToArgb), New Rectangle((left + l.Left) / 0.254, (top + l.Top) / 0.254, (l.Right - l.Left) / 0.254, (l.Bottom - l.Top) / 0.254), mStringAlignment)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws one label at the page origin. HasMorePages only continues when mMultiPage was forced
    ''' on, and then each further page is the next copy, variant or label.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        DrawFields(e, 0, 0)
        ' Check for more pages.
        e.HasMorePages = HasMorePages()
    End Sub

    ''' <summary>
    ''' Fills a LabelCountX by LabelCountY grid row by row. Each cell's origin is margin + index ×
    ''' (label size + gap). In the 3x7 A4 layout (margin 8, width 62, gap 3) the columns start at 8,
    ''' 73 and 138 mm, and rows at 1, 40, 79 mm and so on. The cursor advances after every cell, and
    ''' the page ends early once no labels remain. A full grid with labels left continues on the
    ''' next page, starting again at the first cell.
    ''' </summary>
    Private Sub PrintMultiPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim CountX, CountY As Integer
        Dim left As Single = 0
        Dim top As Single = 0
        ' With LabelCountY 0 the loop body never runs, so nothing is drawn and HasMorePages keeps
        ' its default False, which ends the job.
        While CountY < mLabelLayout.LabelCountY
            left = mLabelLayout.MarginX + (CountX * (mLabelLayout.LabelWidth + mLabelLayout.LabelGapX))
            top = mLabelLayout.MarginY + (CountY * (mLabelLayout.LabelHeight + mLabelLayout.LabelGapY))
            DrawFields(e, left, top)
            CountX += 1
            If CountX = mLabelLayout.LabelCountX Then
                CountY += 1
                CountX = 0
            End If
            ' Check for more pages.
            e.HasMorePages = HasMorePages()
            If Not e.HasMorePages Then Exit While
        End While
    End Sub

    ''' <summary>
    ''' Advances the cursor by one drawn label and reports whether another follows. Copies are the
    ''' innermost step, then size/colour variants (only for PrintSizeColor.All), then labels. A
    ''' label with Count 2 and three variants draws variant 0 twice, then variant 1 twice, then
    ''' variant 2 twice. It returns False at once when not in multi-page mode, so single jobs stay
    ''' one page.
    ''' </summary>
    Private Function HasMorePages() As Boolean
        If Not mMultiPage Then Return False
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
            ' Outside PrintSizeColor.All, the variant index stays 0, and labels with no copies are
            ' skipped when moving to the next label.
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
        ' Reached when the cursor has run past the last label.
        Return False
    End Function

    ''' <summary>
    ''' Returns a predefined layout for a label type. Sizes and positions are in millimetres, and
    ''' the name comes from the enum's type converter. Field order matters here for the "#More"
    ''' chains and for "?" variables that later fields read. Unlisted types get an empty
    ''' LabelLayout.
    ''' </summary>
    Public Shared Function MakeLabelLayout(ByVal labelType As ArticleLabelType) As LabelLayout
        Select Case labelType
            Case ArticleLabelType.JewleryLabel
                ' Smykkeetikett
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 60, .Height = 25, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 1
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3
                b.Top = 6
                b.Size = 12
                b.Format = "c"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 1
                b.Top = 15
                b.Size = 30
                b.FontName = "#Code128"
                Return n
            Case ArticleLabelType.JewleryLabelEan
                ' Smykkeetikett EAN
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 60, .Height = 25, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 1
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3
                b.Top = 6
                b.Size = 12
                b.Format = "c"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 1
                b.Top = 15
                b.Size = 30
                b.FontName = "#Ean13"
                Return n
            Case ArticleLabelType.Label28x78
                ' Landscape with a 28 mm width and a 78 mm height, so the field coordinates run up
                ' to 78 across. The three fields that follow make the supplier number print as
                ' "article no / supplier no".
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Height = 78, .Width = 28, .Landscape = True}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Left = 60
                b.Top = 3
                b.Format = "d"
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 6
                b.Right = 78
                b.Bottom = 15
                b.Size = 12
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 16
                b.Size = 30
                b.FontName = "#Code128"
                ' Leverandørvareno
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=/"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "SupplierArticleNo"
                b.Left = 3
                b.Top = 21
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 15
                b.Right = 75
                b.Bottom = 25
                b.Size = 24
                b.Align = StringAlignment.Far
                b.Format = "n"
                b.FontName = "Arial Narrow"
                Return n
            Case ArticleLabelType.Label35x15P
                ' Strekkode og pris
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Height = 15, .Width = 35, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.FontName = "#Code128"
                b.Left = 0
                b.Top = 3
                b.Size = 30
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 2
                b.Top = 5
                b.Format = "c"
                b.Size = 12
                Return n
            Case ArticleLabelType.Label35x35P_Date
                ' Pakkedato
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Height = 35, .Width = 35, .Landscape = True}
                Dim b As LabelLayoutField
                ' Dato
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Left = 0
                b.Top = 25
                b.Size = 24
                b.Format = "dd.MM"
                Return n
            Case ArticleLabelType.Label36x20P
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 36, .Height = 20, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 1
                b.Right = 35
                b.Bottom = 6
                b.Size = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 7
                b.Size = 25
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 1
                b.Top = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 13
                b.Right = 35
                b.Bottom = 19
                b.Size = 12
                b.Align = StringAlignment.Far
                b.Format = "c"
                Return n
            Case ArticleLabelType.Label40x27P
                ' Med varebeskrivelse og pris
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 11
                b.Size = 30
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 16
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 20
                b.Right = 34
                b.Bottom = 26
                b.Size = 12
                b.Format = "c"
                b.Align = StringAlignment.Far
                Return n
            Case ArticleLabelType.Label40x27P_EAN
                ' Med varebeskrivelse og pris
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 3
                b.Top = 11
                b.Size = 30
                b.FontName = "#Ean13"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 20
                b.Right = 34
                b.Bottom = 26
                b.Size = 12
                b.Format = "c"
                b.Align = StringAlignment.Far
                Return n
            Case ArticleLabelType.Label40x27P_EAN_ArtNo
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 1
                b.Right = 39
                b.Bottom = 8
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 1
                b.Top = 11
                b.Size = 9
                b.Right = 39
                b.Bottom = 16
                b.Align = StringAlignment.Center
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 5
                b.Top = 17
                b.Size = 30
                b.FontName = "#Ean13"
                Return n
            Case ArticleLabelType.Label40x27P_SizeColor
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "Name"
                b.Left = 1
                b.Top = 1
                b.Right = 39
                b.Bottom = 4
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "SupplierArticleNo"
                b.Left = 1
                b.Top = 11
                b.Size = 9
                b.Right = 20
                b.Bottom = 16
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 5
                b.Top = 17
                b.Size = 30
                b.FontName = "#Ean13"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 20
                b.Top = 11
                b.Right = 39
                b.Bottom = 15
                b.Size = 12
                b.Format = "n"
                b.Align = StringAlignment.Far
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Size"
                b.Left = 1
                b.Top = 5
                b.Right = 15
                b.Bottom = 8
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Color"
                b.Left = 18
                b.Top = 5
                b.Right = 39
                b.Bottom = 8
                b.Size = 9
                Return n
            Case ArticleLabelType.Label40x27P_NoPrice
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 15
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 15
                b.Size = 30
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 20
                b.Size = 9
                Return n
            Case ArticleLabelType.Label40x27P_NoPrice_EAN
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 15
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 3
                b.Top = 15
                b.Size = 30
                b.FontName = "#Ean13"
                Return n
            Case ArticleLabelType.Label40x27P_SmallCode
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 11
                b.Size = 30
                b.FontName = "#SmallCode128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 16
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 20
                b.Right = 34
                b.Bottom = 26
                b.Size = 12
                b.Format = "c"
                b.Align = StringAlignment.Far
                Return n
            Case ArticleLabelType.Label40x27P_SmallFont
                ' Med varebeskrivelse, liten skrift
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 17
                b.Size = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 17
                b.Size = 30
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 22
                b.Size = 9
                Return n
            Case ArticleLabelType.Label40x27PP
                ' Med varebeskrivelse og pris
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 11
                b.Size = 30
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 16
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 20
                b.Right = 39
                b.Bottom = 26
                b.Size = 12
                b.Format = "c"
                b.Align = StringAlignment.Far
                ' Forslag til utsalgspris inkl mva
                b = n.LabelLayoutFields.AddNew
                b.Field = "SuggestedPriceWithVat"
                b.Left = 1
                b.Top = 21
                b.Right = 20
                b.Bottom = 26
                b.Size = 9
                b.Format = "c"
                Return n
            Case ArticleLabelType.Label40x27Ticket
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 11
                b.Size = 12
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Format = "d"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=/"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.ID"
                b.Left = 1
                b.Top = 13
                b.Size = 9
                Return n
            Case ArticleLabelType.Label40x60P
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 60, .Landscape = True}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "StandardLocation"
                b.Left = 0
                b.Top = 12
                b.Right = 60
                b.Bottom = 18
                b.Size = 12
                b.Align = StringAlignment.Center
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Left = 0
                b.Top = 20
                b.Right = 60
                b.Bottom = 26
                b.Size = 12
                b.Align = StringAlignment.Center
                Return n
            Case ArticleLabelType.Label43x25P
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 43, .Height = 25, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 43
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 43
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 43
                b.Bottom = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 11
                b.Size = 30
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 16
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Top = 19
                b.Right = 40
                b.Bottom = 24
                b.Size = 12
                b.Format = "c"
                b.Align = StringAlignment.Far
                Return n
            Case ArticleLabelType.Label45x27x2
                ' Two 45 mm labels side by side plus 3 mm, drawn on one page. Every field is
                ' repeated 47 mm further right for the second label, for example Left 3 becomes
                ' Left 50.
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 45 * 2 + 3, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 3
                b.Right = 44
                b.Bottom = 6
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 45 + 3 + 2
                b.Top = 3
                b.Right = 44 + 45 + 3
                b.Bottom = 6
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 7
                b.FontName = "#Code128"
                b.Size = 30
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 45 + 3 + 2
                b.Top = 7
                b.FontName = "#Code128"
                b.Size = 30
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 3
                b.Top = 12
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Articleno"
                b.Left = 45 + 3 + 2
                b.Top = 12
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 3
                b.Top = 18
                b.Right = 3 + 20
                b.Bottom = 26
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 45 + 3 + 2
                b.Top = 18
                b.Right = 45 + 3 + 2 + 3 + 17
                b.Bottom = 26
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3 + 1
                b.Top = 19
                b.Right = 3 + 19
                b.Bottom = 25
                b.Color = Color.White
                b.Format = "n"
                b.Align = StringAlignment.Far
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 45 + 3 + 2 + 1
                b.Top = 19
                b.Right = 45 + 3 + 2 + 19
                b.Bottom = 25
                b.Color = Color.White
                b.Format = "n"
                b.Align = StringAlignment.Far
                Return n
            Case ArticleLabelType.Label54x70L
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 54, .Height = 70, .Landscape = True}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 3
                b.Right = 57
                b.Bottom = 10
                b.Size = 20
                b.FontStyle = FontStyle.Bold
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Line"
                b.Left = 3
                b.Top = 15
                b.Right = 57
                b.Bottom = 15
                b.Size = 3
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3
                b.Top = 25
                b.Right = 57
                b.Bottom = 40
                b.Size = 40
                b.FontStyle = FontStyle.Bold
                ' Whole-number grouping followed by the literal text ",-" in quotes, so a price
                ' prints without decimals and ends in ",-".
                b.Format = "#,##0" & ChrW(34) & ",-" & ChrW(34)
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 5
                b.Top = 16
                b.Size = 40
                b.FontName = "#Code128"
                Return n
            Case ArticleLabelType.Label75x25_4L
                ' Med varebeskrivelse og pris
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 75, .Height = 25.4, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 0
                b.Right = 72
                b.Bottom = 10
                b.Size = 11
                b = n.LabelLayoutFields.AddNew
                b.Field = "Supplier.Name"
                b.Left = 3
                b.Top = 10
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 14
                b.Size = 30
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 19
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3
                b.Right = 72
                b.Top = 16
                b.Bottom = 24
                b.Size = 18
                b.Align = StringAlignment.Far
                b.Format = "n"
                Return n
            Case ArticleLabelType.Label75x31P
                ' Med varebeskrivelse og pris
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 75, .Height = 31, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 75
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 75
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 6
                b.Right = 72
                b.Bottom = 15
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 16
                b.Size = 40
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 24
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3
                b.Right = 72
                b.Top = 20
                b.Bottom = 28
                b.Size = 18
                b.Align = StringAlignment.Far
                b.Format = "n"
                Return n
            Case ArticleLabelType.Label75x31P_NoPrice
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 75, .Height = 31, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 75
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 75
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 6
                b.Right = 72
                b.Bottom = 15
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 16
                b.Size = 40
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 24
                b.Size = 9
                Return n
            Case ArticleLabelType.Label78x28
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 78, .Height = 28, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Left = 50
                b.Top = 3
                b.Right = 72 + 3
                b.Bottom = 6
                b.Align = StringAlignment.Far
                b.Size = 8
                b.Format = "d"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 6
                b.Right = 72
                b.Bottom = 15
                b.Size = 12
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 3
                b.Top = 16
                b.Size = 30
                b.FontName = "#Code128"
                ' Leverandørvareno
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=/"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "SupplierArticleNo"
                b.Left = 3
                b.Top = 21
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 3
                b.Right = 72
                b.Top = 17
                b.Bottom = 17 + 10
                b.Size = 24
                b.FontName = "Arial Narrow"
                b.Align = StringAlignment.Far
                b.Format = "n"
                Return n
            Case ArticleLabelType.Label80x100
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 80, .Height = 100, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Logo"
                b.Left = 1
                b.Top = 1
                b.Right = 79
                b.Bottom = 20
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 20
                b.Right = 80
                b.Bottom = 24
                b.Size = 12
                b.Align = StringAlignment.Center
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 0
                b.Right = 80
                b.Top = 50
                b.Bottom = 55
                b.Size = 12
                b.Align = StringAlignment.Center
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Left = 1
                b.Top = 95
                b.Size = 12
                b.Format = "d"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.ID"
                b.Left = 50
                b.Top = 60
                b.Size = 30
                b.FontName = "#Code128"
                Return n
            Case ArticleLabelType.Label95x44CybeNix
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 95, .Height = 44, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                ' The chains here combine several values. The first "#More+" value is printed in
                ' front of the description. The label text and the number of items are joined into
                ' one line. The constant digits, the left-clipped six-digit number and the
                ' four-character count ("012" becomes "0120") are concatenated into the
                ' even-length digit string that Interleaved 2 of 5 needs.
                b.Field = "NobbNo"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 5
                b.Top = 3
                ' Levnr:
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Levnr: 071332"
                b.Left = 5
                b.Top = 7
                ' Antall
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Antall:"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "PackingCount"
                b.Left = 35
                b.Top = 7
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Almera"
                b.Left = 62
                b.Top = 7
                ' 071332
                b = n.LabelLayoutFields.AddNew
                b.Field = "=071332"
                b.FontName = "#More"
                b = n.LabelLayoutFields.AddNew
                b.Field = "NobbNo"
                b.FontName = "#More"
                b.Padding = PaddingEnum.LeftClip
                b.PaddingChar = CChar("0")
                b.TotalLength = 6
                ' Strekkode 25
                b = n.LabelLayoutFields.AddNew
                b.Field = "PackingCount"
                b.Format = "000"
                b.Padding = PaddingEnum.RightClip
                b.PaddingChar = CChar("0")
                b.TotalLength = 4
                b.FontName = "#Interleaved2of5"
                b.Size = 40
                b.Left = 5
                b.Top = 18
                ' EAN
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.FontName = "#Ean13"
                b.Size = 40
                b.Left = 5
                b.Top = 27
                Return n
            Case ArticleLabelType.LabelA4_3_7
                ' A4, 62x36, 3x7
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 210, .Height = 297, .Landscape = False, .MultiPage = True, .LabelWidth = 62, .LabelHeight = 36, .LabelGapX = 3, .LabelGapY = 3, .LabelCountX = 3, .LabelCountY = 7, .MarginX = 8, .MarginY = 1}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 3
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 3
                b.Top = 8
                b.Size = 40
                b.FontName = "#Ean13"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Format = "d"
                b.Left = 39
                b.Top = 8
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "PackingCount"
                b.Left = 49
                b.Top = 15
                b.Size = 8
                b.Format = "#"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 5
                b.Top = 25
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "SupplierArticleNo"
                b.Left = 5
                b.Top = 29
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 1
                b.Top = 28
                b.Right = 61
                b.Bottom = 35
                b.Align = StringAlignment.Far
                b.Format = "n"
                b.FontName = "Arial Narrow"
                b.Size = 18
                Return n
            Case ArticleLabelType.LabelA4_3_7NamePrice
                ' A4, 62x36, 3x7
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 210, .Height = 297, .Landscape = False, .MultiPage = True, .LabelWidth = 62, .LabelHeight = 36, .LabelGapX = 3, .LabelGapY = 3, .LabelCountX = 3, .LabelCountY = 7, .MarginX = 8, .MarginY = 1}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 3
                b.Top = 3
                b.Right = 59
                b.Bottom = 10
                b.Size = 22
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.FontName = "#More+"
                b.Format = "n"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=/"
                b.FontName = "#More+"
                ' This and the next field only appear when the rule holds (RuleOperator 3, which
                ' the comment in the A4 3x5 layout lists as gt, against "=0"). Otherwise the
                ' centred box below shows just the price.
                b.RuleField1 = "AlternativePrice2"
                b.RuleOperator = 3
                b.RuleField2 = "=0"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#AlternativePrice2"
                b.FontName = "#More"
                b.Format = "n"
                b.RuleField1 = "AlternativePrice2"
                b.RuleOperator = 3
                b.RuleField2 = "=0"
                b = n.LabelLayoutFields.AddNew
                b.Field = "="
                b.Left = 0
                b.Top = 24
                b.Right = 62
                b.Bottom = 31
                b.Align = StringAlignment.Center
                b.Size = 22
                Return n
            Case ArticleLabelType.LabelA4_5_3L
                ' A4, 99x39, 3x5
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 210, .Height = 297, .Landscape = True, .MultiPage = True, .LabelWidth = 99, .LabelHeight = 39, .LabelCountX = 3, .LabelCountY = 5}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 5
                b.Top = 5
                b.Right = 98
                b.Bottom = 12
                b.Size = 18
                b.FontName = "Arial Narrow"
                b = n.LabelLayoutFields.AddNew
                b.Field = "Description"
                b.Left = 5
                b.Top = 12
                b.Right = 98
                b.Bottom = 16
                b.Size = 12
                b.FontName = "Arial Narrow"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.FontName = "#More"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=   Lev:"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "Supplier.SupplierNo"
                b.Left = 5
                b.Top = 17
                b.Right = 98
                b.Bottom = 20
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 6
                b.Top = 23
                b.Size = 40
                b.FontName = "#Code128"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ArticleNo"
                b.Left = 5
                b.Top = 31
                b.Size = 8
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Pris pr. KG"
                b.Left = 49
                b.Right = 96
                b.Top = 25
                b.Bottom = 29
                b.Size = 8
                b.Align = StringAlignment.Far
                b.RuleField1 = "CountFromScale"
                b.RuleOperator = 0  ' 0=eq, 1=nq, 2=lt, 3=gt
                b.RuleField2 = "=1"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Price"
                b.Left = 0
                b.Right = 98
                b.Top = 29
                b.Bottom = 38
                b.Size = 24
                b.Align = StringAlignment.Far
                b.Format = "n"
                Return n
            Case ArticleLabelType.LabelOrderIDUnitCount
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 80, .Height = 15, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                ' Builds "order id - count" on the first line and "today -> delivery date" on the
                ' line at 7 mm, through two "#More+" chains.
                b.Field = "#ExternalData.Order.ID"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=-"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Count"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.FontName = "#More+"
                b.Format = "d"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=->"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.Order.DeliveryDate"
                b.Format = "d"
                b.Left = 0
                b.Top = 7
                Return n
            Case ArticleLabelType.LabelOrderBarcode
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 50, .Height = 25, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.Customer.Name"
                b.Left = 2
                b.Top = 2
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.Customer.Telephone"
                b.Size = 9
                b.Left = 2
                b.Top = 6
                b = n.LabelLayoutFields.AddNew
                ' The literal text is prefixed to the order ID inside the Code 128 barcode. The
                ' "=Ordrenr." chain prefixes the plain-text ID below it.
                b.Field = "=%%d"
                b.FontName = "#more"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.ID"
                b.FontName = "#Code128"
                b.Size = 40
                b.Left = 2
                b.Top = 10
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Ordrenr."
                b.FontName = "#more+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.ID"
                b.Size = 9
                b.Left = 5
                b.Top = 17
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Now"
                b.Format = "d"
                b.Size = 6
                b.Left = 2
                b.Top = 22
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Count"
                b.Size = 6
                b.Left = 40
                b.Top = 22
                b.Right = 48
                b.Bottom = 24
                b.Align = StringAlignment.Far
                Return n
            Case ArticleLabelType.GiftcardNoLabel
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 50, .Height = 22, .Landscape = False}
                n.Description = "Sett denne som standard etikett og velg ""Skriv etiketter"" på gavekortvaren. Det vil da skrives ut en strekkode som er gavekortnummeret når man selger gavekort. NB! Man kan ikke selge flere gavekort på samme ordrelinje."
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.SerialNumbersString"
                b.Left = 5
                b.Top = 5
                b.FontName = "#Code128"
                b.Size = 40
                b = n.LabelLayoutFields.AddNew
                b.Field = "#ExternalData.SerialNumbersString"
                b.Left = 5
                b.Top = 16
                Return n
            Case ArticleLabelType.Label40x27P_ShelfLife
                Dim n As New LabelLayout With {.Name = ComponentModel.TypeDescriptor.GetConverter(labelType).ConvertToString(labelType), .Width = 40, .Height = 27, .Landscape = False}
                Dim b As LabelLayoutField
                b = n.LabelLayoutFields.AddNew
                b.Field = "#FillRectangle"
                b.Left = 0
                b.Top = 0
                b.Right = 40
                b.Bottom = 6
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Setup.Name"
                b.Left = 0
                b.Top = 1
                b.Right = 40
                b.Bottom = 5
                b.Align = StringAlignment.Center
                b.Size = 9
                b.Color = Color.White
                b = n.LabelLayoutFields.AddNew
                b.Field = "#Description"
                b.Left = 1
                b.Top = 7
                b.Right = 40
                b.Bottom = 11
                b.Size = 9
                b = n.LabelLayoutFields.AddNew
                b.Field = "#EanNo"
                b.Left = 3
                b.Top = 11
                b.Size = 30
                b.FontName = "#Ean13"
                b = n.LabelLayoutFields.AddNew
                ' The first prompt prefills with the current "Now" and stores the answer back into
                ' "Now". The second always asks for an integer stored as "dager". "%Now" then
                ' shows the chosen date, and "%Now+%dagerd" adds that many days, so a packing date
                ' with 5 gives a date five days later.
                b.Field = "?date,=Now,Pakkedato:"
                b = n.LabelLayoutFields.AddNew
                b.Field = "?integer,dager,Holdbarhet?"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Pakkedato:"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "%Now"
                b.Left = 0
                b.Top = 21 - 4
                b.Right = 40
                b.Bottom = 21
                b.Size = 10
                b.Format = "dd.MM.yyyy"
                b = n.LabelLayoutFields.AddNew
                b.Field = "=Best før:"
                b.FontName = "#More+"
                b = n.LabelLayoutFields.AddNew
                b.Field = "%Now+%dagerd"
                b.Left = 0
                b.Top = 21 + 1
                b.Right = 40
                b.Bottom = 27
                b.Size = 10
                b.Format = "dd.MM.yyyy"
                Return n
            Case Else
                Return New LabelLayout
        End Select
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set once Dispose has run, so cleanup is not repeated.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clear empties the list object itself. A list supplied through ArticleLabels is
                ' therefore emptied for the caller too.
                mArticleLabels?.Clear()
                mPrintDocument?.Dispose()
                If mBrushes IsNot Nothing Then
                    ' Releases the cached brushes and fonts from the last PrintLabels call
                    ' together with the print document and the shared StringFormat.
                    For Each kvp As KeyValuePair(Of Integer, Brush) In mBrushes
                        kvp.Value?.Dispose()
                    Next
                End If
                If mFonts IsNot Nothing Then
                    For Each kvp As KeyValuePair(Of String, Font) In mFonts
                        kvp.Value?.Dispose()
                    Next
                End If
                mStdFont?.Dispose()
                mMedFont?.Dispose()
                mExLrgFont?.Dispose()
                mLrgFont?.Dispose()
                mRight?.Dispose()
                mStringAlignment?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
