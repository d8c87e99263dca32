' Draws one order onto a printed page from a layout of positioned fields and nested lists.
' PrintDocument_PrintPage walks the layout's top-level fields and resolves each one to a value: a
' built-in "#" keyword, a "=" literal, or an order property looked up by name. It then draws the
' value as an image, barcode or text. Lists go to PrintFields, which recurses through child
' collections and stacks rows vertically. Every drawn object is recorded in mPrintedObjects. Both
' CheckRule overloads and Compare decide whether a field or list row is printed at all.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class PrintOrderDocument

    ''' <summary>
    ''' Layout coordinates are divided by 0.254 throughout, which turns millimetres into the
    ''' hundredths of an inch used by the printer Graphics (25.4 / 0.254 = 100, one inch). Fields
    ''' are handled in layout order, and that order matters because "#more" fields and the
    ''' check-digit keywords share the accumulated string s.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim value As Object
        ' Holds text gathered from "#more" fields until the next normally printed field, and is
        ' also the input for the mod10, mod11 and mod10ean check digits.
        Dim s As String = String.Empty
        Dim fst As StringFormat = New StringFormat()

        For Each field As PrintField In mOrderDocument.PrintDocument.Fields

            value = Nothing

            ' A leading "#" selects a built-in keyword, compared case-insensitively. Shape
            ' keywords draw straight away and leave value as Nothing, so they skip the rule check
            ' and the text path below.
            If field.Field.StartsWith("#") Then
                Select Case field.Field.Substring(1).ToLower

                    Case "setup.name"
                        value = mSetup.Name
                    Case "setup.logo"
                        value = mSetup.Logo
                    Case "now"
                        value = Now
                    Case "line"
                        e.Graphics.DrawLine(New Pen(field.Color, field.Size), CType(field.Left / 0.254, Single), CType(field.Top / 0.254, Single), CType(field.Right / 0.254, Single), CType(field.Bottom / 0.254, Single))
                    Case "fillrectangle"
                        e.Graphics.FillRectangle(mBrushes(field.Color.ToArgb), CType(field.Left / 0.254, Single), CType(field.Top / 0.254, Single), CType((field.Right - field.Left) / 0.254, Single), CType((field.Bottom - field.Top) / 0.254, Single))
                    Case "rectangle"
                        e.Graphics.DrawRectangle(New Pen(field.Color, field.Size), CType(field.Left / 0.254, Single), CType(field.Top / 0.254, Single), CType((field.Right - field.Left) / 0.254, Single), CType((field.Bottom - field.Top) / 0.254, Single))
                    ' The check digit is computed over the text collected so far in s, so the
                    ' digits must come from earlier "#more" fields; with nothing collected it is
                    ' computed over an empty string.
                    Case "mod10"
                        value = PrintInvoice.CheckDigit10(s)
                    Case "mod11"
                        value = PrintInvoice.CheckDigit11(s)
                    Case "mod10ean"
                        value = PELLANOR.Ean.CheckDigit(s)
                    ' An unknown keyword yields an empty string rather than Nothing, so it still
                    ' goes through the text path and flushes any collected "#more" text.
                    Case Else
                        value = String.Empty
                End Select
            ElseIf field.Field.StartsWith("=") Then
                ' "=" makes the rest of the field text a literal value, e.g. "=Total:" prints
                ' "Total:".
                value = field.Field.Substring(1)
            Else

                ' Property names are matched ignoring case. When no property matches, value stays
                ' Nothing and the field is silently skipped.
                Dim pdc As ComponentModel.PropertyDescriptor = PELLANOR.ObjectBase.GetItemProperties(GetType(Order)).Find(field.Field, True)
                If pdc IsNot Nothing Then
                    value = pdc.GetValue(mOrder)
                End If

            End If

            ' The field's rule is evaluated against the order itself, not against any list item.
            If value IsNot Nothing AndAlso CheckRule(field, mOrder) Then

                If TypeOf (value) Is Drawing.Image Then

                    ' Width and Height are read late-bound from an Object. The image is scaled to
                    ' fit the field box with its aspect ratio kept and centred along the axis that
                    ' has room left.
                    Dim ratio As Single = value.Width / value.Height

                    ' Image narrower than the box: full box height, centred horizontally. Example:
                    ' a 40x20 mm box with a square image gives temp = 20 and padding = 20, so it
                    ' is drawn 20 mm wide starting 10 mm in from Left.
                    If ratio < (field.Right - field.Left) / (field.Bottom - field.Top) Then

                        Dim temp As Single = (field.Bottom - field.Top) * ratio
                        Dim padding As Single = (field.Right - field.Left) - temp
                        e.Graphics.DrawImage(value, New RectangleF(CType((field.Left + (padding / 2)) / 0.254, Single), CType(field.Top / 0.254, Single), CType((field.Right - field.Left - padding) / 0.254, Single), CType((field.Bottom - field.Top) / 0.254, Single)))

                    Else

                        ' Image wider than or as wide as the box: full box width, with the
                        ' leftover height split equally above and below.
                        Dim temp As Single = (field.Right - field.Left) / ratio
                        Dim padding As Single = (field.Bottom - field.Top) - temp
                        e.Graphics.DrawImage(value, New RectangleF(CType(field.Left / 0.254, Single), CType((field.Top + (padding / 2)) / 0.254, Single), CType((field.Right - field.Left) / 0.254, Single), CType((field.Bottom - field.Top - padding) / 0.254, Single)))

                    End If

                Else

                    Dim printToString As String
                    ' Strings are never passed through Format, so a format only affects numbers,
                    ' dates and other non-string values.
                    If field.Format <> String.Empty Then
                        If TypeOf (value) Is String Then
                            printToString = value
                        Else
                            printToString = Format(value, field.Format)
                        End If
                    Else
                        printToString = value.ToString
                    End If

                    ' Padding runs only when both TotalLength and Padding are greater than zero.
                    ' The Clip variants also cut to TotalLength, keeping the leftmost characters:
                    ' "123456" with LeftClip and length 4 gives "1234", and "12" with padding char
                    ' "0" gives "0012".
                    If field.TotalLength > 0 AndAlso field.Padding > 0 Then

                        Select Case field.Padding
                            Case PaddingEnum.Left
                                printToString = printToString.PadLeft(field.TotalLength, field.PaddingChar)
                            Case PaddingEnum.LeftClip
                                printToString = printToString.PadLeft(field.TotalLength, field.PaddingChar).Substring(0, field.TotalLength)
                            Case PaddingEnum.Right
                                printToString = printToString.PadRight(field.TotalLength, field.PaddingChar)
                            Case PaddingEnum.RightClip
                                printToString = printToString.PadRight(field.TotalLength, field.PaddingChar).Substring(0, field.TotalLength)
                        End Select

                    End If

                    ' A font name starting with "#more" (any case) turns the field into a
                    ' collector. "#more+" adds a trailing space, so "A" then "B" through "#more+"
                    ' become "A B ".
                    If field.FontName.ToLower.StartsWith("#more") Then
                        'Collect string, but don't print yet

                        If field.FontName.ToLower = "#more+" Then
                            s = s & printToString & " "
                        Else
                            s = s & printToString
                        End If

                    Else

                        'Output string, and collect text this string
                        If s <> String.Empty Then
                            ' Collected text is prefixed to this field's text and then cleared, so
                            ' it is printed once, with this field's font and position.
                            printToString = s & printToString
                            s = String.Empty
                        End If

                        ' A font name starting with "#" names a barcode type instead of a font.
                        ' Unknown names, and values other than String, Decimal or Integer, draw
                        ' nothing.
                        If field.FontName.StartsWith("#") Then

                            If TypeOf (value) Is String OrElse TypeOf (value) Is Decimal OrElse TypeOf (value) Is Integer Then

                                'Field value could be printed as extra barcode

                                Select Case field.FontName.Substring(1).ToLower

                                    Case "code128"

                                        ' Printers with a custom resolution that is not a multiple
                                        ' of 100 dpi get a bar-width factor of DpiX/100, rounded
                                        ' to an integer. The position is rescaled by the same
                                        ' factor. For example, at 203 dpi the factor is 2 and a 10
                                        ' mm Left (39 units) lands at (100/203)*39*2, about 38.4.
                                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                            Dim thePrintCorrectionFactor As Integer = CType(e.Graphics.DpiX / 100, Integer)
                                            Dim barcode As Drawing.Bitmap = PELLANOR.Code128.GetCode128(printToString, field.Size, thePrintCorrectionFactor, False, False)
                                            barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                            e.Graphics.DrawImage(barcode, New PointF((100 / e.Graphics.DpiX) * CType(field.Left / 0.254, Integer) * thePrintCorrectionFactor, (100 / e.Graphics.DpiY) * CType(field.Top / 0.254, Integer) * thePrintCorrectionFactor))
                                        Else
                                            ' Standard resolutions use a fixed bar width of 2 and
                                            ' a bitmap marked as 200 dpi, so the printed size does
                                            ' not depend on the printer resolution.
                                            Dim barcode As Drawing.Bitmap = PELLANOR.Code128.GetCode128(printToString, field.Size, 2, False, False)
                                            barcode.SetResolution(200, 200)
                                            e.Graphics.DrawImage(barcode, CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer))
                                        End If

                                    Case "smallcode128"

                                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                            Dim thePrintCorrectionFactor As Integer = CType(e.Graphics.DpiX / 100, Integer)
                                            Dim barcode As Drawing.Bitmap = PELLANOR.Code128.GetCode128(printToString, field.Size, CType(thePrintCorrectionFactor / 2, Integer), False, False)
                                            barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                            e.Graphics.DrawImage(barcode, New PointF((100 / e.Graphics.DpiX) * CType(field.Left / 0.254, Integer) * thePrintCorrectionFactor, (100 / e.Graphics.DpiY) * CType(field.Top / 0.254, Integer) * thePrintCorrectionFactor))
                                        Else
                                            Dim barcode As Drawing.Bitmap = PELLANOR.Code128.GetCode128(printToString, field.Size, 1, False, False)
                                            barcode.SetResolution(200, 200)
                                            e.Graphics.DrawImage(barcode, CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer))
                                        End If

                                    Case "ean13"

                                        ' Only valid GTIN-13 text is printed as EAN-13; any other
                                        ' text falls back to Code 128 with the same sizing rules.
                                        If PELLANOR.Ean.IsGTIN13(printToString) Then

                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                Dim thePrintCorrectionFactor As Integer = CType(e.Graphics.DpiX / 100, Integer)
                                                Dim barcode As Drawing.Bitmap = PELLANOR.Ean.GetEan13(printToString, field.Size, thePrintCorrectionFactor)
                                                barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                e.Graphics.DrawImage(barcode, New PointF((100 / e.Graphics.DpiX) * CType(field.Left / 0.254, Integer) * thePrintCorrectionFactor, (100 / e.Graphics.DpiY) * CType(field.Top / 0.254, Integer) * thePrintCorrectionFactor))
                                            Else
                                                Dim barcode As Drawing.Bitmap = PELLANOR.Ean.GetEan13(printToString, field.Size, 2)
                                                barcode.SetResolution(200, 200)
                                                e.Graphics.DrawImage(barcode, CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer))
                                            End If

                                        Else

                                            'Bonnummer in barcode
                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                Dim thePrintCorrectionFactor As Integer = CType(e.Graphics.DpiX / 100, Integer)
                                                Dim barcode As Drawing.Bitmap = PELLANOR.Code128.GetCode128(printToString, field.Size, thePrintCorrectionFactor, False, False)
                                                barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                e.Graphics.DrawImage(barcode, New PointF((100 / e.Graphics.DpiX) * CType(field.Left / 0.254, Integer) * thePrintCorrectionFactor, (100 / e.Graphics.DpiY) * CType(field.Top / 0.254, Integer) * thePrintCorrectionFactor))
                                            Else
                                                Dim barcode As Drawing.Bitmap = PELLANOR.Code128.GetCode128(printToString, field.Size, 2, False, False)
                                                barcode.SetResolution(200, 200)
                                                e.Graphics.DrawImage(barcode, CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer))
                                            End If

                                        End If

                                    Case "interleaved2of5"
                                        'Bonnummer in barcode
                                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                            Dim thePrintCorrectionFactor As Integer = CType(e.Graphics.DpiX / 100, Integer)
                                            Dim barcode As Drawing.Bitmap = PELLANOR.Interleaved2of5.Get2of5(printToString, field.Size, thePrintCorrectionFactor)
                                            barcode.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                            e.Graphics.DrawImage(barcode, New PointF((100 / e.Graphics.DpiX) * CType(field.Left / 0.254, Integer) * thePrintCorrectionFactor, (100 / e.Graphics.DpiY) * CType(field.Top / 0.254, Integer) * thePrintCorrectionFactor))
                                        Else
                                            Dim barcode As Drawing.Bitmap = PELLANOR.Interleaved2of5.Get2of5(printToString, field.Size, 2)
                                            barcode.SetResolution(200, 200)
                                            e.Graphics.DrawImage(barcode, CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer))
                                        End If

                                End Select
                            End If
                        Else

                            ' With no Right edge the text is drawn from its top-left point without
                            ' wrapping. Otherwise it is laid out in a box with the field's
                            ' alignment.
                            If field.Right = 0 Then
                                'No extra info, so free printing
                                e.Graphics.DrawString(printToString, mFonts.Item(field.FontName & "." & field.Size & "." & field.FontStyle), mBrushes(field.Color.ToArgb), CType(field.Left / 0.254, Single), CType(field.Top / 0.254, Single))
                            Else
                                'Setup text format
                                fst = New StringFormat
                                fst.Alignment = field.Align

                                ' With no Bottom, the text is measured at the box width so the
                                ' rectangle grows to the wrapped height instead of clipping.
                                If field.Bottom = 0 Then
                                    'Check the height using the width given
                                    Dim sizf As SizeF = e.Graphics.MeasureString(printToString, mFonts.Item(field.FontName & "." & field.Size & "." & field.FontStyle), CType((field.Right - field.Left) / 0.254, Integer))
                                    e.Graphics.DrawString(printToString, mFonts.Item(field.FontName & "." & field.Size & "." & field.FontStyle), mBrushes(field.Color.ToArgb), New Rectangle(CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer), CType(sizf.Width, Integer), CType(sizf.Height, Integer)), fst)
                                Else
                                    e.Graphics.DrawString(printToString, mFonts.Item(field.FontName & "." & field.Size & "." & field.FontStyle), mBrushes(field.Color.ToArgb), New Rectangle(CType(field.Left / 0.254, Integer), CType(field.Top / 0.254, Integer), CType((field.Right - field.Left) / 0.254, Integer), CType((field.Bottom - field.Top) / 0.254, Integer)), fst)
                                End If
                            End If
                        End If
                    End If

                End If

            End If

            ' Placed inside the field loop, so the lists are printed once per field. Rows already
            ' in mPrintedObjects are skipped, which stops an object from being drawn twice. The
            ' property is found by reflection with an exact, case-sensitive name.
            For Each list As PrintList In mOrderDocument.PrintDocument.Lists
                PrintFields(mOrder.GetType.GetProperty(list.Field).GetValue(mOrder, Nothing), list, e, 0)
            Next

        Next

    End Sub

    'Print fields foreach list
    Private Sub PrintFields(ByVal List As Object, ByVal PrintList As PrintList, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal PosY As Integer)

        ' Reused for every field of every row; only its alignment is changed per field.
        Dim s As Drawing.StringFormat = New Drawing.StringFormat()

        ' The row origin is the parent's offset plus this list's Top. For example, PosY 0 and Top
        ' 50 mm give 196.85, stored as 197 after rounding.
        Dim posy2 As Integer = PosY + (PrintList.Top / 0.254)

        Dim value As Object
        Dim f As Font

        ' Tracks the lowest point drawn by the current row's fields and becomes the top of the
        ' next row.
        Dim departureY As Integer

        For Each obj As ObjectBase In List
            ' mPrintedObjects is keyed by object, so each object is printed at most once, even
            ' when it appears in several lists or calls.
            If Not mPrintedObjects.Contains(obj) Then
                If CheckRule(PrintList, obj) Then

                    mPrintedObjects.Add(obj, Nothing)

                    For Each field As PrintField In PrintList.Fields
                        ' Row fields always resolve to properties of the item, matched ignoring
                        ' case. "#" and "=" have no meaning here.
                        value = PELLANOR.ObjectBase.GetItemProperties(obj.GetType).Find(field.Field, True).GetValue(obj)
                        If Not (value Is Nothing) Then

                            f = New Drawing.Font(field.FontName, field.Size, field.FontStyle)
                            s.Alignment = field.Align

                            ' Each branch draws in black with a font built from the field's
                            ' settings and extends departureY to the bottom of what it drew, so
                            ' the tallest field sets the next row's position.
                            If field.Right = 0 Then 'No Right param, so no Bottom param -> unframed -> not tested!
                                e.Graphics.DrawString(Format(value, field.Format), f, Drawing.Brushes.Black, CType(field.Left / 0.254, Single), CType(field.Top / 0.254 + posy2, Single))
                                If posy2 + (field.Top / 0.254) + f.Height > departureY Then
                                    departureY = posy2 + (field.Top / 0.254) + f.Height
                                End If
                            ElseIf field.Bottom = 0 Then 'No bottom, so no real bottom
                                ' The width is derived the same way as in the framed case, and the
                                ' measured height decides both the drawn box and the row's bottom.
                                Dim size = e.Graphics.MeasureString(Format(value, field.Format), f, CType((field.Right / 0.254) - (field.Left / 0.254), Integer))
                                e.Graphics.DrawString(Format(value, field.Format), f, Drawing.Brushes.Black, New Rectangle(CType(field.Left / 0.254, Integer), CType(field.Top / 0.254 + posy2, Integer), CType(size.Width, Integer), CType(size.Height, Integer)), s)
                                If posy2 + (field.Top / 0.254) + size.Height > departureY Then
                                    departureY = posy2 + (field.Top / 0.254) + size.Height
                                End If
                            Else 'Normal situation
                                e.Graphics.DrawString(Format(value, field.Format), f, Drawing.Brushes.Black, New Rectangle(CType(field.Left / 0.254, Integer), CType(field.Top / 0.254 + posy2, Integer), CType((field.Right / 0.254) - (field.Left / 0.254), Integer), CType((field.Bottom / 0.254) - (field.Top / 0.254), Integer)), s)
                                ' In a framed field the row bottom is the field's Bottom edge,
                                ' even when the text is shorter.
                                If posy2 + (field.Bottom / 0.254) > departureY Then
                                    departureY = posy2 + (field.Bottom / 0.254)
                                End If
                            End If

                        End If
                    Next

                    ' Child lists start at this row's top (posy2), each offset further by its own
                    ' Top.
                    For Each child As PrintList In PrintList.Lists
                        PrintFields(obj.GetType.GetProperty(child.Field).GetValue(obj, Nothing), child, e, posy2)
                    Next
                    ' The next sibling row begins where the lowest field of this row ended.
                    posy2 = departureY
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decides whether a list row is printed by comparing two operands. An empty RuleField1 means
    ''' there is no rule and the row prints.
    ''' </summary>
    Private Function CheckRule(ByVal l As PrintList, ByVal o As PELLANOR.ObjectBase) As Boolean

        'Check position in rule
        If l.RuleField1 <> String.Empty Then

            Dim value1 As Object
            ' An operand starting with "#" or "=" is the literal text after that character;
            ' otherwise it is a property of the row object found ignoring case.
            If l.RuleField1(0) <> "#" AndAlso l.RuleField1(0) <> "=" Then
                value1 = PELLANOR.ObjectBase.GetItemProperties(o.GetType).Find(l.RuleField1, True).GetValue(o)
            Else
                value1 = l.RuleField1.Substring(1)
            End If

            Dim value2 As Object
            If l.RuleField2(0) <> "#" AndAlso l.RuleField2(0) <> "=" Then
                value2 = PELLANOR.ObjectBase.GetItemProperties(o.GetType).Find(l.RuleField2, True).GetValue(o)
            Else
                value2 = l.RuleField2.Substring(1)
            End If

            ' Compare returns -1, 0 or 1, or -2 when the values cannot be compared. A -2 fails
            ' Equal, LT and GT but passes NotEqual.
            Dim comparison As Integer = Me.Compare(value1, value2)
            ' LT and GT accept only exactly -1 and 1. Example: property Quantity = 7 against "=5"
            ' converts "5" to 5, compares 7 to 5, gets 1, and GT passes.
            Select Case l.RuleOperator
                Case RuleOperator.Equal
                    If comparison = 0 Then Return True Else Return False
                Case RuleOperator.NotEqual
                    If comparison = 0 Then Return False Else Return True
                Case RuleOperator.LT
                    If comparison = -1 Then Return True Else Return False
                Case RuleOperator.GT
                    If comparison = 1 Then Return True Else Return False
            End Select

        End If

        ' An operator that matches none of the cases also falls through to here and prints the
        ' row.
        Return True

    End Function

    ''' <summary>
    ''' Orders two values of possibly different types. Nothing and empty strings are treated as the
    ''' same empty value and sort before any non-empty value. Otherwise the first value's
    ''' IComparable is tried, then the second's, then late-bound operators. Any failure gives -2.
    ''' </summary>
    Private Function Compare(ByVal value1 As Object, ByVal value2 As Object) As Integer

        'Geen element, ze zijn dan gelijk
        If value1 Is Nothing OrElse (TypeOf value1 Is String AndAlso String.IsNullOrEmpty(CType(value1, String))) Then
            'value1 is leeg, ongeacht value2.
            If value2 Is Nothing OrElse (TypeOf value2 Is String AndAlso String.IsNullOrEmpty(CType(value2, String))) Then
                ' Both sides are empty, so they count as equal.
                Return 0
            Else
                Return -1
            End If
        ElseIf value2 Is Nothing OrElse (TypeOf value2 Is String AndAlso String.IsNullOrEmpty(CType(value2, String))) Then
            'value2 is leeg, maar value1 niet.
            Return 1
        End If

        ' When the types differ, the second value is first converted to the first value's type
        ' through its TypeConverter. For example, an Integer and the string "5" become 5. A failed
        ' conversion or comparison returns -2.
        Dim comparable1 As IComparable = TryCast(value1, IComparable)
        If comparable1 IsNot Nothing Then
            Try
                If comparable1.GetType Is value2.GetType Then
                    Return comparable1.CompareTo(value2)
                Else
                    Return comparable1.CompareTo(TypeDescriptor.GetConverter(comparable1).ConvertFrom(value2))
                End If
            Catch ex As Exception
                Return -2
            End Try
        End If

        ' Here value1 is not comparable, so value2 is compared to value1 and the result is negated
        ' to keep the ordering as seen from value1.
        Dim comparable2 As IComparable = TryCast(value2, IComparable)
        If comparable2 IsNot Nothing Then
            Try
                If comparable2.GetType Is value1.GetType Then
                    Return comparable2.CompareTo(value1) * -1
                Else
                    Return comparable2.CompareTo(TypeDescriptor.GetConverter(comparable2).ConvertFrom(value1)) * -1
                End If
            Catch ex As Exception
                Return -2
            End Try
        End If

        ' Neither value implements IComparable, so the late-bound = and < operators decide. An
        ' exception from either yields -2.
        Try
            If value1 = value2 Then Return 0
            If value1 < value2 Then Return -1
            Return 1
        Catch ex As Exception
            Return -2
        End Try

    End Function

    ''' <summary>
    ''' Same rule logic as the list overload, but applied to a single field against the object it is
    ''' printed for.
    ''' </summary>
    Private Function CheckRule(ByVal l As PrintField, ByVal o As PELLANOR.ObjectBase) As Boolean

        'Check position in rule
        If l.RuleField1 <> String.Empty Then

            Dim value1 As Object
            ' Only "=" marks a literal here. A "#" operand is looked up as a property name, unlike
            ' the list rule.
            If l.RuleField1(0) <> "=" Then
                value1 = PELLANOR.ObjectBase.GetItemProperties(o.GetType).Find(l.RuleField1, True).GetValue(o)
            Else
                value1 = l.RuleField1.Substring(1)
            End If

            Dim value2 As Object
            If l.RuleField2(0) <> "=" Then
                value2 = PELLANOR.ObjectBase.GetItemProperties(o.GetType).Find(l.RuleField2, True).GetValue(o)
            Else
                value2 = l.RuleField2.Substring(1)
            End If

            Dim comparison As Integer = Me.Compare(value1, value2)
            Select Case l.RuleOperator
                Case RuleOperator.Equal
                    If comparison = 0 Then Return True Else Return False
                Case RuleOperator.NotEqual
                    If comparison = 0 Then Return False Else Return True
                Case RuleOperator.LT
                    If comparison = -1 Then Return True Else Return False
                Case RuleOperator.GT
                    If comparison = 1 Then Return True Else Return False
            End Select

        End If

        Return True

    End Function

End Class
