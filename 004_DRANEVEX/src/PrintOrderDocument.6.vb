' Draws one order onto a print page by walking a layout of fields and lists and turning each into
' text, an image, a shape or a barcode. PrintDocument_PrintPage resolves each page field to a
' value (a special "#" name, an "=" literal or an order property), checks its show rule, formats
' and pads it, then draws it or carries it forward as a prefix for a later field. After each field
' it hands every layout list to PrintFields, which stacks list items down the page and recurses
' into nested lists. Both paths call CheckRule, which relies on Compare, and both share
' mPrintedObjects so that an item is drawn only once. Fonts and brushes must be cached in mFonts
' and mBrushes before printing starts.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public Class PrintOrderDocument

    ''' <summary>
    ''' Handles one page. Every layout coordinate is divided by 0.254, which turns millimetres
    ''' into the hundredths of an inch that a print Graphics uses by default, so 25.4 becomes
    ''' 100.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim o As Object
        ' Text gathered from "#more" fields, which is put in front of the next field that
        ' actually prints and is also the input to the check-digit fields.
        Dim ts As String = String.Empty

        Dim smf As New StringFormat()
        For Each pf As PrintField In mOrderDocument.PrintDocument.Fields

            o = Nothing
            ' A "#" field names a special value or shape instead of an order property.
            If pf.Field.StartsWith("#") Then
                Select Case pf.Field.Substring(1).ToLower
                    Case "setup.name"
                        o = mSetup.Name
                    Case "setup.logo"
                        o = mSetup.Logo
                    Case "now"
                        o = Now
                    Case "line"
                        ' The shape cases draw at once and leave o as Nothing, so they are
                        ' drawn before the show rule is checked and are not affected by it.
                        e.Graphics.DrawLine(New Pen(pf.Color, pf.Size), CSng(pf.Left / 0.254), CSng(pf.Top / 0.254), CSng(pf.Right / 0.254), CSng(pf.Bottom / 0.254))
                    Case "fillrectangle"
                        e.Graphics.FillRectangle(mBrushes(pf.Color.ToArgb), CSng(pf.Left / 0.254), CSng(pf.Top / 0.254), CSng((pf.Right - pf.Left) / 0.254), CSng((pf.Bottom - pf.Top) / 0.254))
                    Case "rectangle"
                        e.Graphics.DrawRectangle(New Pen(pf.Color, pf.Size), CSng(pf.Left / 0.254), CSng(pf.Top / 0.254), CSng((pf.Right - pf.Left) / 0.254), CSng((pf.Bottom - pf.Top) / 0.254))
                    Case "mod10"
                        ' The check digit is computed over ts. For example, an order-number
                        ' field with FontName "#more", followed by a "#mod10" field with a
                        ' normal font, prints the number followed by its check digit.
                        o = PrintInvoice.CheckDigit10(ts)
                    Case "mod11"
                        o = PrintInvoice.CheckDigit11(ts)
                    Case "mod10ean"
                        o = PELLANOR.Ean.CheckDigit(ts)
                    Case Else
                        ' An unknown "#" name gives an empty string, which is still drawn and
                        ' so flushes any pending ts.
                        o = String.Empty
                End Select
            Else
                If pf.Field.StartsWith("=") Then
                    ' "=" marks literal text; the rest of the field string is printed as it
                    ' is.
                    o = pf.Field.Substring(1)
                Else
                    Dim properties As PropertyDescriptorCollection
                    Dim property1 As PropertyDescriptor
                    properties = PELLANOR.ObjectBase.GetItemProperties(GetType(Order))
                    ' The name lookup ignores case; if no property matches, o stays Nothing
                    ' and the field draws nothing.
                    property1 = properties.Find(pf.Field, True)
                    If Not property1 Is Nothing Then
                        o = property1.GetValue(mOrder)
                    End If
                End If
            End If

            ' A field is drawn only when it has a value and its show rule, checked against the
            ' order, passes.
            If Not o Is Nothing AndAlso CheckRule(pf, mOrder) Then
                If TypeOf (o) Is Image Then
                    ' The image is fitted inside the box while keeping its aspect ratio. If
                    ' the image is narrower than the box, it fills the height and is centred
                    ' across; otherwise it fills the width and is centred down. Example: a
                    ' 40×20 box with a square image gives newWidth 20 and delta 20, so the
                    ' image starts 10 in from the left and is 20 wide.
                    Dim imgRatio As Single = o.Width / o.Height
                    If imgRatio < (pf.Right - pf.Left) / (pf.Bottom - pf.Top) Then
                        Dim newWidth As Single = (pf.Bottom - pf.Top) * imgRatio
                        Dim delta As Single = pf.Right - pf.Left - newWidth
                        e.Graphics.DrawImage(o, New RectangleF((pf.Left + delta / 2) / 0.254, pf.Top / 0.254, (pf.Right - pf.Left - delta) / 0.254, (pf.Bottom - pf.Top) / 0.254))
                    Else
                        Dim newHeight As Single = (pf.Right - pf.Left) / imgRatio
                        Dim delta As Single = pf.Bottom - pf.Top - newHeight
                        e.Graphics.DrawImage(o, New RectangleF(pf.Left / 0.254, (pf.Top + delta / 2) / 0.254, (pf.Right - pf.Left) / 0.254, (pf.Bottom - pf.Top - delta) / 0.254))
                    End If
                Else
                    Dim s As String
                    If pf.Format <> String.Empty Then
                        ' Strings ignore Format; other values go through the Visual Basic
                        ' Format function with the field's pattern.
                        If TypeOf (o) Is String Then
                            s = o
                        Else
                            s = Format(o, pf.Format)
                        End If
                    Else
                        s = o.ToString()
                    End If

                    ' A Padding of zero, or a TotalLength of zero or less, leaves the text as
                    ' it is.
                    If pf.TotalLength > 0 AndAlso pf.Padding > 0 Then
                        Select Case pf.Padding
                            Case PaddingEnum.Left
                                s = s.PadLeft(pf.TotalLength, pf.PaddingChar)
                            Case PaddingEnum.LeftClip
                                ' The clip variants cut the padded text to exactly TotalLength
                                ' and keep its leftmost characters, so "12345" with LeftClip
                                ' and length 3 becomes "123". The plain variants only pad, so
                                ' longer text stays long.
                                s = s.PadLeft(pf.TotalLength, pf.PaddingChar).Substring(0, pf.TotalLength)
                            Case PaddingEnum.Right
                                s = s.PadRight(pf.TotalLength, pf.PaddingChar)
                            Case PaddingEnum.RightClip
                                s = s.PadRight(pf.TotalLength, pf.PaddingChar).Substring(0, pf.TotalLength)
                        End Select
                    End If

                    ' A "#more" font means this text is not drawn now but appended to ts;
                    ' "#more+" also adds a separating space.
                    If pf.FontName.ToLower.StartsWith("#more") Then
                        If pf.FontName.ToLower = "#more+" Then
                            ts &= s & " "
                        Else
                            ts &= s
                        End If
                    Else
                        ' Any text gathered so far goes in front of this field, and ts is then
                        ' emptied.
                        If ts <> String.Empty Then
                            s = ts & s
                            ts = String.Empty
                        End If

                        ' A "#" font names a barcode type. Only String, Decimal and Integer
                        ' values are encoded; other types draw nothing here.
                        If pf.FontName.StartsWith("#") Then
                            If TypeOf (o) Is String OrElse TypeOf (o) Is Decimal OrElse TypeOf (o) Is Integer Then
                                Select Case pf.FontName.Substring(1).ToLower
                                    Case "code128"
                                        ' When the printer uses a custom resolution that is
                                        ' not a multiple of 100 dpi, the bar module scale is
                                        ' DpiX/100 and the bitmap gets the device resolution.
                                        ' The position is then scaled by 100/Dpi×scale, so at
                                        ' 300 dpi the scale is 3 and a Left of 25.4 maps to
                                        ' 100/300×100×3 = 100. Otherwise a fixed scale of 2 at
                                        ' 200 dpi is used.
                                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                            Dim scale As Integer = e.Graphics.DpiX / 100
                                            Dim bm As Bitmap = PELLANOR.Code128.GetCode128(s, pf.Size, scale, False, False)
                                            bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                            e.Graphics.DrawImage(bm, New PointF(100 / e.Graphics.DpiX * CInt(pf.Left / 0.254) * scale, 100 / e.Graphics.DpiY * CInt(pf.Top / 0.254) * scale))
                                        Else
                                            Dim bm As Bitmap = PELLANOR.Code128.GetCode128(s, pf.Size, 2, False, False)
                                            bm.SetResolution(200, 200)
                                            e.Graphics.DrawImage(bm, CInt(pf.Left / 0.254), CInt(pf.Top / 0.254))
                                        End If
                                    Case "smallcode128"
                                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                            Dim scale As Integer = e.Graphics.DpiX / 100
                                            ' The small variant uses half the module scale, or 1
                                            ' instead of 2 in the fixed case.
                                            Dim bm As Bitmap = PELLANOR.Code128.GetCode128(s, pf.Size, CInt(scale / 2), False, False)
                                            bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                            e.Graphics.DrawImage(bm, New PointF(100 / e.Graphics.DpiX * CInt(pf.Left / 0.254) * scale, 100 / e.Graphics.DpiY * CInt(pf.Top / 0.254) * scale))
                                        Else
                                            Dim bm As Bitmap = PELLANOR.Code128.GetCode128(s, pf.Size, 1, False, False)
                                            bm.SetResolution(200, 200)
                                            e.Graphics.DrawImage(bm, CInt(pf.Left / 0.254), CInt(pf.Top / 0.254))
                                        End If
                                    Case "ean13"
                                        ' Text that fails the GTIN-13 test is printed as a
                                        ' Code 128 barcode instead, with the same sizing
                                        ' rules.
                                        If PELLANOR.Ean.IsGTIN13(s) Then
                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                Dim scale As Integer = e.Graphics.DpiX / 100
                                                Dim bm As Bitmap = PELLANOR.Ean.GetEan13(s, pf.Size, scale)
                                                bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                e.Graphics.DrawImage(bm, New PointF(100 / e.Graphics.DpiX * CInt(pf.Left / 0.254) * scale, 100 / e.Graphics.DpiY * CInt(pf.Top / 0.254) * scale))
                                            Else
                                                Dim bm As Bitmap = PELLANOR.Ean.GetEan13(s, pf.Size, 2)
                                                bm.SetResolution(200, 200)
                                                e.Graphics.DrawImage(bm, CInt(pf.Left / 0.254), CInt(pf.Top / 0.254))
                                            End If
                                        Else
                                            If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                                Dim scale As Integer = e.Graphics.DpiX / 100
                                                Dim bm As Bitmap = PELLANOR.Code128.GetCode128(s, pf.Size, scale, False, False)
                                                bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                                e.Graphics.DrawImage(bm, New PointF(100 / e.Graphics.DpiX * CInt(pf.Left / 0.254) * scale, 100 / e.Graphics.DpiY * CInt(pf.Top / 0.254) * scale))
                                            Else
                                                Dim bm As Bitmap = PELLANOR.Code128.GetCode128(s, pf.Size, 2, False, False)
                                                bm.SetResolution(200, 200)
                                                e.Graphics.DrawImage(bm, CInt(pf.Left / 0.254), CInt(pf.Top / 0.254))
                                            End If
                                        End If
                                    Case "interleaved2of5"
                                        If e.PageSettings.PrinterResolution.Kind = PrinterResolutionKind.Custom AndAlso e.PageSettings.PrinterResolution.X Mod 100 <> 0 Then
                                            Dim scale As Integer = e.Graphics.DpiX / 100
                                            Dim bm As Bitmap = PELLANOR.Interleaved2of5.Get2of5(s, pf.Size, scale)
                                            bm.SetResolution(e.Graphics.DpiX, e.Graphics.DpiY)
                                            e.Graphics.DrawImage(bm, New PointF(100 / e.Graphics.DpiX * CInt(pf.Left / 0.254) * scale, 100 / e.Graphics.DpiY * CInt(pf.Top / 0.254) * scale))
                                        Else
                                            Dim bm As Bitmap = PELLANOR.Interleaved2of5.Get2of5(s, pf.Size, 2)
                                            bm.SetResolution(200, 200)
                                            e.Graphics.DrawImage(bm, CInt(pf.Left / 0.254), CInt(pf.Top / 0.254))
                                        End If
                                End Select
                            End If
                        Else
                            ' A Right of 0 draws the text at a single point with no wrapping
                            ' and no alignment.
                            If pf.Right = 0 Then
                                e.Graphics.DrawString(s, mFonts(pf.FontName & "." & pf.Size & "." & pf.FontStyle), mBrushes(pf.Color.ToArgb), pf.Left / 0.254, pf.Top / 0.254)
                            Else
                                Dim sf As New StringFormat()
                                sf.Alignment = pf.Align
                                ' A Bottom of 0 keeps the box width and measures the height
                                ' the wrapped text needs; otherwise the text is clipped to the
                                ' fixed box.
                                If pf.Bottom = 0 Then
                                    Dim sizef = e.Graphics.MeasureString(s, mFonts(pf.FontName & "." & pf.Size & "." & pf.FontStyle), CInt((pf.Right - pf.Left) / 0.254))
                                    e.Graphics.DrawString(s, mFonts(pf.FontName & "." & pf.Size & "." & pf.FontStyle), mBrushes(pf.Color.ToArgb), New Rectangle(pf.Left / 0.254, pf.Top / 0.254, sizef.Width, sizef.Height), sf)
                                Else
                                    e.Graphics.DrawString(s, mFonts(pf.FontName & "." & pf.Size & "." & pf.FontStyle), mBrushes(pf.Color.ToArgb), New Rectangle(pf.Left / 0.254, pf.Top / 0.254, (pf.Right - pf.Left) / 0.254, (pf.Bottom - pf.Top) / 0.254), sf)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' This runs after every page field, not once per page. Items already drawn are in
            ' mPrintedObjects, so later passes skip them.
            For Each pl As PrintList In mOrderDocument.PrintDocument.Lists
                ' Here the list property is found by reflection with a case-sensitive name,
                ' unlike the field lookup above; nesting starts at offset 0.
                PrintFields(mOrder.GetType().GetProperty(pl.Field).GetValue(mOrder, Nothing), pl, e, 0)
            Next

        Next


    End Sub
    ''' <summary>
    ''' Draws each item of List as a band of fields below the previous item and recurses into
    ''' the item's nested lists at the band's offset. PosY is the parent offset in hundredths of
    ''' an inch; field positions are taken relative to the band.
    ''' </summary>
    Private Sub PrintFields(ByVal List As Object, ByVal PrintList As PrintList, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal PosY As Integer)
        Dim f As Font
        Dim smf As New StringFormat()
        Dim o As Object
        ' The list's own Top is added once, so every item band and every field offset is
        ' measured from it.
        Dim PositionY As Integer = PosY + PrintList.Top / 0.254
        Dim MaxPositionY As Integer
        For Each ob As PELLANOR.ObjectBase In List
            ' An item is drawn only if no earlier pass drew it and it passes the list's rule;
            ' recording it first keeps repeated calls from printing it twice.
            If Not mPrintedObjects.Contains(ob) AndAlso CheckRule(PrintList, ob) Then
                mPrintedObjects.Add(ob, Nothing)
                For Each pf As PrintField In PrintList.Fields
                    ' Each list field must name an existing property of the item; the value
                    ' comes from a case-insensitive lookup.
                    Dim properties = PELLANOR.ObjectBase.GetItemProperties(ob.GetType())
                    Dim property1 As PropertyDescriptor
                    property1 = properties.Find(pf.Field, True)
                    o = property1.GetValue(ob)
                    If Not o Is Nothing Then
                        ' List text always uses a new font built from the field settings and a
                        ' black brush; the mFonts and mBrushes caches are not used here.
                        f = New Font(pf.FontName, pf.Size, pf.FontStyle)
                        smf.Alignment = pf.Align
                        If pf.Right = 0 Then
                            e.Graphics.DrawString(Format(o, pf.Format), f, Brushes.Black, pf.Left / 0.254, pf.Top / 0.254 + PositionY)
                            ' MaxPositionY follows the lowest bottom edge drawn for this item.
                            ' Example: PositionY 39, a field Top of 5 (19.685) and a font
                            ' height of 15 give 73.685, stored as 74.
                            If PositionY + pf.Top / 0.254 + f.Height > MaxPositionY Then
                                MaxPositionY = PositionY + pf.Top / 0.254 + f.Height
                            End If
                        Else
                            If pf.Bottom = 0 Then
                                Dim sizef = e.Graphics.MeasureString(Format(o, pf.Format), f, CInt(pf.Right / 0.254 - pf.Left / 0.254))
                                e.Graphics.DrawString(Format(o, pf.Format), f, Brushes.Black, New Rectangle(pf.Left / 0.254, pf.Top / 0.254 + PositionY, sizef.Width, sizef.Height), smf)
                                If PositionY + pf.Top / 0.254 + sizef.Height > MaxPositionY Then
                                    MaxPositionY = PositionY + pf.Top / 0.254 + sizef.Height
                                End If
                            Else
                                e.Graphics.DrawString(Format(o, pf.Format), f, Brushes.Black, New Rectangle(pf.Left / 0.254, pf.Top / 0.254 + PositionY, pf.Right / 0.254 - pf.Left / 0.254, pf.Bottom / 0.254 - pf.Top / 0.254), smf)
                                ' With a fixed box, the box bottom counts as the field's
                                ' bottom edge, whatever the text needs.
                                If PositionY + pf.Bottom / 0.254 > MaxPositionY Then
                                    MaxPositionY = PositionY + pf.Bottom / 0.254
                                End If
                            End If
                        End If
                    End If
                Next
                For Each pl As PrintList In PrintList.Lists
                    PrintFields(ob.GetType().GetProperty(pl.Field).GetValue(ob, Nothing), pl, e, PositionY)
                Next
                ' The next item starts below this item's lowest field. Rows drawn by nested
                ' lists do not move it, because the recursive call returns nothing.
                PositionY = MaxPositionY
            End If
        Next

    End Sub
    ''' <summary>
    ''' Decides whether a list item is shown. With no RuleField1 the item is always shown. Each
    ''' side is a literal when it starts with "#" or "=", with its first character dropped;
    ''' otherwise it is a property of the item. An operator not listed in the cases also shows
    ''' the item.
    ''' </summary>
    Private Function CheckRule(ByVal l As PrintList, ByVal o As PELLANOR.ObjectBase) As Boolean
        If l.RuleField1 <> String.Empty Then
            Dim value1 As Object
            If l.RuleField1(0) <> "#" AndAlso l.RuleField1(0) <> "=" Then
                Dim properties1 = PELLANOR.ObjectBase.GetItemProperties(o.GetType)
                Dim property1 As PropertyDescriptor = properties1.Find(l.RuleField1, True)
                value1 = property1.GetValue(o)
            Else
                value1 = l.RuleField1.Substring(1)
            End If
            Dim value2 As Object
            ' RuleField2 is indexed without an empty check, so a rule that has RuleField1 also
            ' needs a RuleField2.
            If l.RuleField2(0) <> "#" AndAlso l.RuleField2(0) <> "=" Then
                Dim properties2 = PELLANOR.ObjectBase.GetItemProperties(o.GetType)
                Dim property2 As PropertyDescriptor = properties2.Find(l.RuleField2, True)
                value2 = property2.GetValue(o)
            Else
                value2 = l.RuleField2.Substring(1)
            End If
            ' Compare returns -2 when the values cannot be compared. Then Equal, LessThan and
            ' GreaterThan fail and NotEqual passes.
            Dim compareTo As Integer = Compare(value1, value2)
            Select Case l.RuleOperator
                Case PELLANOR.RuleOperator.Equal
                    If compareTo = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Case PELLANOR.RuleOperator.NotEqual
                    If compareTo = 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Case PELLANOR.RuleOperator.LessThan
                    If compareTo = -1 Then
                        Return True
                    Else
                        Return False
                    End If
                Case PELLANOR.RuleOperator.GreaterThan
                    If compareTo = 1 Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        End If
        Return True
    End Function
    ''' <summary>
    ''' Orders two rule values and returns -1, 0 or 1, or -2 on failure. Nothing and empty
    ''' strings sort below everything else and are equal to each other.
    ''' </summary>
    Private Function Compare(ByVal value1 As Object, ByVal value2 As Object) As Integer
        If value1 Is Nothing OrElse (TypeOf (value1) Is String AndAlso String.IsNullOrEmpty(value1)) Then
            If value2 Is Nothing OrElse (TypeOf (value2) Is String AndAlso String.IsNullOrEmpty(value2)) Then
                Return 0
            Else
                Return -1
            End If
        ElseIf value2 Is Nothing OrElse (TypeOf (value2) Is String AndAlso String.IsNullOrEmpty(value2)) Then
            Return 1
        End If

        ' value1's own comparison is tried first. If the types differ, value2 is converted
        ' with value1's TypeConverter, so Decimal 5 against the literal "10" converts "10" to
        ' 10 and gives -1.
        Dim comparable As IComparable = TryCast(value1, IComparable)
        If comparable IsNot Nothing Then
            Try
                If comparable.GetType() Is value2.GetType() Then
                    Return comparable.CompareTo(value2)
                Else
                    Return comparable.CompareTo(TypeDescriptor.GetConverter(comparable).ConvertFrom(value2))
                End If
            Catch ex As Exception
                Return -2
            End Try
        End If

        ' The reverse is tried next, and the sign is flipped to keep value1 on the left.
        Dim comparable2 As IComparable = TryCast(value2, IComparable)
        If comparable2 IsNot Nothing Then
            Try
                If comparable2.GetType() Is value1.GetType() Then
                    Return comparable2.CompareTo(value1) * -1
                Else
                    Return comparable2.CompareTo(TypeDescriptor.GetConverter(comparable2).ConvertFrom(value1)) * -1
                End If
            Catch ex As Exception
                Return -2
            End Try
        End If

        ' Last, late-bound Visual Basic operators compare the two values; any exception yields
        ' -2.
        Try
            If value1 = value2 Then
                Return 0
            ElseIf value1 < value2 Then
                Return -1
            Else
                Return 1
            End If
        Catch ex As Exception
            Return -2
        End Try
    End Function
    ''' <summary>
    ''' Works like the list rule, but is checked for page fields against the order. Here only
    ''' "=" marks a literal; a "#" side is looked up as a property name.
    ''' </summary>
    Private Function CheckRule(ByVal l As PrintField, ByVal o As PELLANOR.ObjectBase) As Boolean
        If l.RuleField1 <> String.Empty Then
            Dim value1 As Object
            If l.RuleField1(0) <> "=" Then
                Dim properties1 = PELLANOR.ObjectBase.GetItemProperties(o.GetType)
                Dim property1 As PropertyDescriptor = properties1.Find(l.RuleField1, True)
                value1 = property1.GetValue(o)
            Else
                value1 = l.RuleField1.Substring(1)
            End If
            Dim value2 As Object
            If l.RuleField2(0) <> "=" Then
                Dim properties2 = PELLANOR.ObjectBase.GetItemProperties(o.GetType)
                Dim property2 As PropertyDescriptor = properties2.Find(l.RuleField2, True)
                value2 = property2.GetValue(o)
            Else
                value2 = l.RuleField2.Substring(1)
            End If
            Dim compareTo As Integer = Compare(value1, value2)
            Select Case l.RuleOperator
                Case PELLANOR.RuleOperator.Equal
                    If compareTo = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Case PELLANOR.RuleOperator.NotEqual
                    If compareTo = 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Case PELLANOR.RuleOperator.LessThan
                    If compareTo = -1 Then
                        Return True
                    Else
                        Return False
                    End If
                Case PELLANOR.RuleOperator.GreaterThan
                    If compareTo = 1 Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        End If
        Return True
    End Function
End Class
