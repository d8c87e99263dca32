' Holds one shared POS for .NET receipt printer and helpers that lay out text for it. Init opens,
' claims and enables the device named Galderel, which has no fallback. Init then chooses a
' character set and registers a top logo built from Setup. MakeLine and CenterSection size text to
' the printer's RecLineChars, so they need a successful Init first. When MakeLine measures width
' it removes the Bold and size escape sequences, because those print no characters. The public
' string fields are escape sequences that callers embed in print data.
Imports Microsoft.PointOfService
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Threading

Public Class OposPrinter
    Private Shared mPrinter As PosPrinter
    Public Shared InitMessage As String

    Public Shared ReadOnly Property IsActive() As Boolean
        Get
            Return (mPrinter IsNot Nothing)
        End Get
    End Property
    Public Shared ReadOnly Property Printer() As PosPrinter
        Get
            Return mPrinter
        End Get
    End Property

    ''' <summary>
    ''' Places value1 at the left, value2 centred and value3 at the right of one receipt line. For
    ''' value2, the centred start column is lineLen/2 minus half its visible length, rounded to an
    ''' Integer. Example: with lineLen 42, value1 "Ant" (3) and value2 "Vare" (4), the start is 21 -
    ''' 2 = 19, so 16 spaces go between them. If value1 reaches past that column, value2 follows
    ''' value1 directly.
    ''' </summary>
    Public Shared Function MakeLine(ByVal value1 As String, ByVal value2 As String, ByVal value3 As String) As String
        Dim lineLen As Integer = mPrinter.RecLineChars
        Dim resultBuilder As New System.Text.StringBuilder(lineLen)
        If Not String.IsNullOrWhiteSpace(value1) Then
            resultBuilder.Append(value1)
        End If
        If Not String.IsNullOrWhiteSpace(value2) Then
            Dim v12Separator As Integer = (lineLen / 2) - (value2.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length / 2)
            Dim v1StrLen As Integer = value1.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length
            If v12Separator < v1StrLen Then
                resultBuilder.Append(value2)
            Else
                resultBuilder.Append(Space(v12Separator - v1StrLen) & value2)
            End If
        End If

        If Not String.IsNullOrWhiteSpace(value3) Then
            Dim cuttentLength As Integer = resultBuilder.ToString().Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length
            Dim v2strLen As Integer = value3.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length
            ' When value3 does not fit, v2separator is the number of free columns on the current
            ' printed line. With lineLen 42 and a visible length of 40, v2separator is 2. That is
            ' not more than 5 + 1 for a 5-character value3, so 2 spaces finish the line and value3
            ' is right-aligned on the next one, after 37 spaces.
            If v2strLen + cuttentLength > lineLen Then
                Dim v2separator As Object = lineLen - (cuttentLength Mod lineLen)
                If v2separator > v2strLen + 1 Then
                    resultBuilder.Append(Space(v2separator - v2strLen) & value3)
                Else
                    resultBuilder.Append(Space(v2separator))
                    resultBuilder.Append(Space(lineLen - v2strLen) & value3)
                End If
            Else
                ' The pad width adds the escape characters inside value3, so its visible text ends
                ' exactly at column lineLen. Example: with lineLen 42, 23 visible columns used and
                ' a plain "10,00", the pad width is 24, which gives 19 spaces.
                resultBuilder.Append(value3.PadLeft(lineLen - cuttentLength + value3.Length - v2strLen))
            End If
        End If

        Return resultBuilder.ToString()
    End Function
    ''' <summary>
    ''' Returns the section with no line breaks. Each output line is padded or cut to exactly
    ''' RecLineChars, so the printer wraps at those points. Lines longer than that break at the last
    ''' space inside each window of that width, and each piece is centred. A window with no space is
    ''' split hard at the width. An empty line becomes a line of spaces.
    ''' </summary>
    Public Shared Function CenterSection(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        Else
            Dim lineLen As Integer = mPrinter.RecLineChars
            Dim result As New System.Text.StringBuilder
            Dim sr As New IO.StringReader(value)
            Dim line As String = sr.ReadLine()
            While line IsNot Nothing
                Dim ll As Integer = line.Length
                If ll = lineLen Then
                    result.Append(line)
                ElseIf ll < lineLen Then
                    result.Append(CenterShortLine(line, lineLen))
                ElseIf ll > lineLen Then
                    Dim current As Integer = 0
                    While current + lineLen < line.Length
                        Dim spc As Integer = line.Substring(current, lineLen).LastIndexOf(" "c)
                        If spc = -1 Then
                            result.Append(line.Substring(current, lineLen))
                            current += lineLen
                        Else
                            result.Append(CenterShortLine(line.Substring(current, spc), lineLen))
                            current += spc + 1
                        End If
                    End While
                    If current < line.Length Then
                        result.Append(CenterShortLine(line.Substring(current), lineLen))
                    End If
                End If
                line = sr.ReadLine
            End While
            Return result.ToString
        End If
    End Function
    ''' <summary>
    ''' Any odd leftover space goes to the left. Example: "Takk!" on 42 columns leaves 37 spaces, 19
    ''' on the left and 18 on the right.
    ''' </summary>
    Private Shared Function CenterShortLine(ByVal value As String, ByVal lineLength As Integer) As String
        Dim Separation As Integer = lineLength - value.Length
        Dim Centering As Integer = Separation \ 2
        Dim PaddLeft As Integer = Centering
        Return Space(Centering + Separation Mod 2) & value & Space(PaddLeft)
    End Function
    ''' <summary>
    ''' If the printer is already open, the device steps are skipped. The character set and top logo
    ''' are still set again, and the function returns True.
    ''' </summary>
    Public Shared Function Init(ByVal s As Setup) As Boolean
        If mPrinter Is Nothing Then
            Dim posEx As PosExplorer
            Dim di As DeviceInfo
            Try
                posEx = New PosExplorer
            Catch ex As Exception
                InitMessage = "Kunne ikke åpne Pos for .Net - Last ned Pos.net v.1.14 runtime"
                Return False
            End Try
            posEx.Refresh()
            Try
                di = posEx.GetDevice(DeviceType.PosPrinter, "Galderel")
            Catch ex As Exception
                InitMessage = ex.Message
                Return False
            End Try
            If di Is Nothing Then
                InitMessage = "Fant ingen OPOS skrivere med navnet Galderel"
                Return False
            End If
            Try
                mPrinter = posEx.CreateInstance(di)
            Catch ex As Exception
                InitMessage = "Kunne ikke koble til printer DLL fra leverandør" & vbNewLine & "(" & ex.Message & ")"
                Return False
            End Try
            Try
                mPrinter.Open()
            Catch ex As Exception
                InitMessage = "Kunne ikke åpne printerdriveren" & vbNewLine & "(" & ex.Message & ")"
                Try
                    mPrinter.Close()
                Catch
                End Try
                mPrinter = Nothing
                Return False
            End Try
            Try
                ' Waits up to 1000 ms for exclusive access to the printer.
                mPrinter.Claim(1000)
            Catch ex As Exception
                Try
                    mPrinter.Close()
                Catch
                End Try
                mPrinter = Nothing
                InitMessage = "Fikk ikke eksklusiv tilgang til printeren" & vbNewLine & "(" & ex.Message & ")"
                Return False
            End Try
            Thread.Sleep(500)
            Try
                mPrinter.DeviceEnabled = True
            Catch ex As Exception
                Try
                    mPrinter.Close()
                Catch
                End Try
                mPrinter = Nothing
                InitMessage = "kunne ikke aktivere printeren" & vbNewLine & "(" & ex.Message & ")"
                Return False
            End Try

        End If
        SelectCharacterSet()
        MakeTopLogo(s)
        Return True
    End Function

    ''' <summary>
    ''' Uses the first of 997, 999 or 1252 that the printer lists, and otherwise leaves the setting
    ''' unchanged. If reading the list or setting it throws, 1252 and then 850 are tried, and a
    ''' final failure is ignored.
    ''' </summary>
    Private Shared Sub SelectCharacterSet()
        Try
            If mPrinter.CharacterSetList.Contains(997) Then
                mPrinter.CharacterSet = 997
            ElseIf mPrinter.CharacterSetList.Contains(999) Then
                mPrinter.CharacterSet = 999
            ElseIf mPrinter.CharacterSetList.Contains(1252) Then
                mPrinter.CharacterSet = 1252
            End If
        Catch ex As Exception
            Try
                mPrinter.CharacterSet = 1252
            Catch ex2 As Exception
                Try
                    mPrinter.CharacterSet = 850
                Catch ex3 As Exception
                End Try
            End Try
        End Try
    End Sub
    Public Shared Reset As String = Chr(27) & "|N"
    Public Shared AlignC As String = Chr(27) & "|cA"
    Public Shared AlignR As String = Chr(27) & "|rA"
    Public Shared Bold As String = Chr(27) & "|bC"
    Public Shared SizeNormal As String = Chr(27) & "|1C"
    Public Shared SizeWide As String = Chr(27) & "|2C"
    Public Shared SizeHigh As String = Chr(27) & "|3C"
    Public Shared SizeHighWide As String = Chr(27) & "|4C"
    Public Shared PrintBitmap1 As String = Chr(27) & "|1B"
    Public Shared PrintTopLogo As String = Chr(27) & "|tL"
    Public Shared FeedCut As String = Chr(27) & "|fP"
    Private Shared Sub MakeTopLogo(ByVal s As Setup)
        Dim logo As New System.Text.StringBuilder
        logo.Append(OposPrinter.Reset)
        ' LocalLogo takes priority over Logo; text lines are still added when neither exists.
        Dim bitmap As Image = CType(s.LocalLogo, Bitmap)
        If bitmap Is Nothing Then
            bitmap = CType(s.Logo, Bitmap)
        End If
        If bitmap IsNot Nothing Then
            If mPrinter.CapRecBitmap Then
                ' SetBitmap takes a file name, so the image is written to a temp file with a .bmp
                ' extension.
                Dim bmpFilename As String = IO.Path.ChangeExtension(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()), ".bmp")

                'Convert to a bmp file since apparently people can't figure out 
                'that bmp files should have an xx.BMP name

                Using bmp As New Bitmap(bitmap.Width, bitmap.Height)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        ' Drawing onto a white canvas turns transparent areas white. The image
                        ' then goes through GIF in memory before it is saved as BMP.
                        g.Clear(Color.White)
                        g.DrawImageUnscaled(bitmap, 0, 0)
                        Using ms As New IO.MemoryStream()
                            bmp.Save(ms, ImageFormat.Gif)
                            ms.Position = 0
                            Image.FromStream(ms, True).Save(bmpFilename, ImageFormat.Bmp)
                        End Using
                    End Using
                End Using

                ' Logo height defaults to six receipt lines, which fits the Dots map mode. The
                ' other modes use fixed heights in their own units: 0.8 inch in English (0.001
                ' inch units), 20 mm in Metric (0.01 mm units) and 1200 twips.
                Dim logoheight As Integer = mPrinter.RecLineHeight * 6

                Select Case mPrinter.MapMode
                    Case MapMode.English
                        logoheight = 800
                    Case MapMode.Metric
                        logoheight = 2000
                    Case MapMode.Twips
                        logoheight = 1200
                End Select

                'Scale this to preserve the ratio between the width and the newly computed Height
                Dim logowidth As Integer = CInt(logoheight * bitmap.Width / bitmap.Height)
                If logowidth > mPrinter.RecLineWidth Then
                    logowidth = CInt(mPrinter.RecLineWidth * 0.9)
                End If


                With mPrinter
                    ' The image is registered as bitmap 1 on the receipt station, and the
                    ' PrintBitmap1 escape added to the logo text prints it.
                    .SetBitmap(1, PrinterStation.Receipt, bmpFilename, logowidth, PosPrinter.PrinterBitmapCenter)
                End With
                logo.AppendLine(PrintBitmap1)
            End If
        End If
        ' The name is printed centred in high size, then size returns to normal for the optional
        ' second name, the address line and the company number.
        logo.AppendLine(AlignC & SizeHigh & s.Name)
        logo.Append(SizeNormal)
        If Not String.IsNullOrWhiteSpace(s.Name2) Then
            logo.AppendLine(AlignC & s.Name2)
        End If
        logo.AppendLine(AlignC & s.MailingAddress & ", " & s.MailingZip & " " & s.MailingCity)
        logo.AppendLine(AlignC & s.CompanyNo)
        logo.Append(OposPrinter.Reset)
        ' The logo is stored on the printer as the top logo, to be printed wherever the
        ' PrintTopLogo escape appears.
        mPrinter.SetLogo(PrinterLogoLocation.Top, logo.ToString)
    End Sub
End Class
