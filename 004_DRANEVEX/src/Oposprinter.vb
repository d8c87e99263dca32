' Drives a receipt printer through POS for .NET and keeps one shared device in mPrinter. Init
' finds the printer by a fixed logical name, then opens, claims and enables it. It then selects a
' character set and stores the header logo, and after any failed Init mPrinter is Nothing.
' MakeLine and CenterSection size their text by the printer's RecLineChars, so they need a
' successful Init first.
Imports Microsoft.PointOfService

Public Class OposPrinter
    ''' <summary>
    ''' Set only on Init's failure paths and never cleared, so it is meaningful only right after
    ''' Init returns False.
    ''' </summary>
    Public Shared InitMessage As String

    ''' <summary>
    ''' UnifiedPOS escape codes, which the driver interprets. PrintTopLogo prints the header that
    ''' MakeTopLogo stores, and PrintBitmap1 prints the bitmap that MakeTopLogo registers.
    ''' </summary>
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

    Private Shared mPrinter As PosPrinter

    Public Shared ReadOnly Property IsActive As Boolean
        Get
            Return (mPrinter IsNot Nothing)
        End Get
    End Property

    Public Shared ReadOnly Property Printer As PosPrinter
        Get
            Return mPrinter
        End Get
    End Property

    ''' <summary>
    ''' Puts value1 at the left, value2 in the centre and value3 at the right of a line of lineLength
    ''' columns (the receipt printer's RecLineChars when 0), measuring with the
    ''' Bold, SizeHigh and SizeNormal codes removed. With 42 columns and "Item", "x2", "10.00": c =
    ''' 21 - 1 = 20, so 16 spaces start x2 at column 20, and value3 is padded to 20 characters so it
    ''' ends at column 42.
    ''' </summary>
    Public Shared Function MakeLine(ByVal value1 As String, ByVal value2 As String, ByVal value3 As String, Optional ByVal lineLength As Integer = 0) As String
        If lineLength <= 0 Then lineLength = mPrinter.RecLineChars
        Dim sb As New System.Text.StringBuilder(lineLength)

        If Not String.IsNullOrWhiteSpace(value1) Then sb.Append(value1)
        If Not String.IsNullOrWhiteSpace(value2) Then
            ' If value1 already passes this centring column, value2 follows it with no gap.
            Dim c As Integer = CInt(lineLength / 2 - value2.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length / 2)
            Dim v1length As Integer = value1.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length
            If c < v1length Then
                sb.Append(value2)
            Else
                sb.Append(Space(c - v1length) & value2)
            End If
        End If
        If Not String.IsNullOrWhiteSpace(value3) Then
            Dim currentLength As Integer = sb.ToString.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length
            Dim valLength As Integer = value3.Replace(Bold, "").Replace(SizeHigh, "").Replace(SizeNormal, "").Length
            ' When value3 does not fit, the current line is padded out so value3 ends at the right
            ' edge of the next line. With 42 columns, 40 used and a value3 of width 5: val = 2, so
            ' 2 spaces and then 37 spaces plus value3 end at column 84. With 50 used, Mod gives
            ' val = 34, and 29 spaces do the same.
            If valLength + currentLength > lineLength Then
                Dim val = lineLength - (currentLength Mod lineLength)
                If val > valLength + 1 Then
                    sb.Append(Space(val - valLength) & value3)
                Else
                    sb.Append(Space(CInt(val)))
                    sb.Append(Space(lineLength - valLength) & value3)
                End If
            Else
                ' The width adds back the escape characters inside value3, so they do not reduce
                ' the visible padding.
                sb.Append(value3.PadLeft(lineLength - currentLength + value3.Length - valLength))
            End If

        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns pieces that are each exactly lineLength (else RecLineChars) wide with no line breaks between them,
    ''' centring short lines and wrapping long ones at the last space in each window. With 10
    ''' columns, "hello big world" gives " hello big" and "   world  ". A window without a space is
    ''' cut hard, and blank input returns an empty string.
    ''' </summary>
    Public Shared Function CenterSection(ByVal value As String, Optional ByVal lineLength As Integer = 0) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        If lineLength <= 0 Then lineLength = mPrinter.RecLineChars
        Dim sb As New System.Text.StringBuilder
        Dim sReader As New System.IO.StringReader(value)

        Dim s As String = sReader.ReadLine
        Do Until s Is Nothing
            Dim len As Integer = s.Length
            If len = lineLength Then
                sb.Append(s)
            ElseIf len < lineLength Then
                sb.Append(CenterShortLine(s, lineLength))
            ElseIf len > lineLength Then
                Dim i As Integer = 0
                Do While i + lineLength < s.Length
                    Dim lastSpace As Integer = s.Substring(i, lineLength).LastIndexOf(" "c)
                    If lastSpace = -1 Then
                        sb.Append(s.Substring(i, lineLength))
                        i += lineLength
                    Else
                        sb.Append(CenterShortLine(s.Substring(i, lastSpace), lineLength))
                        i += lastSpace + 1
                    End If
                Loop
                If i < s.Length Then
                    sb.Append(CenterShortLine(s.Substring(i), lineLength))
                End If
            End If
            s = sReader.ReadLine
        Loop
        Return sb.ToString
    End Function

    ''' <summary>
    ''' When the difference is odd, the extra space goes on the left: 42 columns and 7 characters
    ''' give 18 spaces before and 17 after.
    ''' </summary>
    Private Shared Function CenterShortLine(ByVal value As String, ByVal lineLength As Integer) As String
        Dim diff As Integer = lineLength - value.Length
        Dim c As Integer = diff \ 2
        Dim l As Integer = c
        c += diff Mod 2
        Return Space(c) & value & Space(l)
    End Function

    ''' <summary>
    ''' Device setup runs only while mPrinter is Nothing, so a later call keeps the device and just
    ''' reselects the character set and rebuilds the header from s. Each failure sets InitMessage
    ''' and returns False. Failures from Open onward also close the device and clear mPrinter.
    ''' </summary>
    Public Shared Function Init(ByVal s As Setup) As Boolean
        If mPrinter Is Nothing Then
            Dim explorer As PosExplorer
            Dim devInfo As DeviceInfo
            Try
                explorer = New PosExplorer
            Catch ex As Exception
                InitMessage = "Kunne ikke åpne Pos for .Net - Last ned Pos.net v.1.14 runtime"
                Return False
            End Try
            explorer.Refresh()
            Try
                devInfo = explorer.GetDevice("PosPrinter", "Galderel")
            Catch ex As Exception
                InitMessage = ex.Message
                Return False
            End Try
            If devInfo Is Nothing Then
                InitMessage = "Fant ingen OPOS skrivere med navnet Galderel"
                Return False
            End If
            Try
                mPrinter = CType(explorer.CreateInstance(devInfo), PosPrinter)
            Catch ex As Exception
                InitMessage = "Kunne ikke koble til printer DLL fra leverandør" & vbCrLf & "(" & ex.Message & ")"
                Return False
            End Try
            Try
                mPrinter.Open()
            Catch ex As Exception
                InitMessage = "Kunne ikke åpne printerdriveren" & vbCrLf & "(" & ex.Message & ")"
                Try
                    mPrinter.Close()
                Catch
                End Try
                mPrinter = Nothing
                Return False
            End Try
            Try
                mPrinter.Claim(1000)
            Catch ex As Exception
                Try
                    mPrinter.Close()
                Catch
                End Try
                mPrinter = Nothing
                InitMessage = "Fikk ikke eksklusiv tilgang til printeren" & vbCrLf & "(" & ex.Message & ")"
                Return False
            End Try
            Threading.Thread.Sleep(500)
            Try
                mPrinter.DeviceEnabled = True
            Catch ex As Exception
                Try
                    mPrinter.Close()
                Catch
                End Try
                mPrinter = Nothing
                InitMessage = "kunne ikke aktivere printeren" & vbCrLf & "(" & ex.Message & ")"
                Return False
            End Try
        End If
        SelectCharacterSet()
        MakeTopLogo(s)

        Return True
    End Function

    ''' <summary>
    ''' Takes the first of 997, 999 and 1252 that the device lists, and otherwise keeps the current
    ''' set. If that throws, it tries 1252 and then 850 directly and ignores any further failure, so
    ''' Init still returns True.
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
            Catch exx As Exception
                Try
                    mPrinter.CharacterSet = 850
                Catch

                End Try
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Stores the header as the receipt's top logo, printed wherever PrintTopLogo appears.
    ''' LocalLogo takes precedence over Logo, and the image is used only if the printer supports
    ''' receipt bitmaps.
    ''' </summary>
    Private Shared Sub MakeTopLogo(ByVal s As Setup)
        Dim sb As New Text.StringBuilder
        sb.Append(Reset)
        Dim logo As System.Drawing.Bitmap
        If s.LocalLogo IsNot Nothing Then
            logo = CType(s.LocalLogo, System.Drawing.Bitmap)
        Else
            logo = CType(s.Logo, System.Drawing.Bitmap)
        End If
        If logo IsNot Nothing AndAlso mPrinter.CapRecBitmap Then
            ' SetBitmap needs a file, so the image is drawn on a white canvas, passed through GIF
            ' in memory, and saved as a temporary .bmp.
            Dim tmpName As String = IO.Path.ChangeExtension(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName), ".bmp")
            Using newImage As New System.Drawing.Bitmap(logo.Width, logo.Height)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newImage)
                    g.Clear(Drawing.Color.White)
                    g.DrawImageUnscaled(logo, 0, 0)
                    Using imageStream As New IO.MemoryStream
                        newImage.Save(imageStream, System.Drawing.Imaging.ImageFormat.Gif)
                        imageStream.Position = 0
                        System.Drawing.Image.FromStream(imageStream, True).Save(tmpName, System.Drawing.Imaging.ImageFormat.Bmp)
                    End Using
                End Using
            End Using
            Dim w, h As Integer
            ' The height is six receipt lines by default. In the English, Metric and Twips map
            ' modes it is replaced by 0.8 inch, 2 cm or 1200 twips.
            h = mPrinter.RecLineHeight * 6
            Select Case mPrinter.MapMode
                Case MapMode.English '1000 = 1 inch
                    h = 800
                Case MapMode.Metric '1000 = 1 cm
                    h = 2000
                Case MapMode.Twips
                    h = 1200
            End Select
            ' Keeps the aspect ratio: 300 by 150 at h = 800 gives w = 1600. A width larger than
            ' the receipt falls back to 90% of the line width.
            w = CInt((h * logo.Width) / logo.Height)
            If w > mPrinter.RecLineWidth Then
                w = CInt(mPrinter.RecLineWidth * 0.9)
            End If
            mPrinter.SetBitmap(1, PrinterStation.Receipt, tmpName, w, PosPrinter.PrinterBitmapCenter)
            sb.AppendLine(PrintBitmap1)
        End If
        ' SizeNormal after the name restores normal size for the address and company lines.
        sb.AppendLine(AlignC & SizeHigh & s.Name)
        sb.Append(SizeNormal)
        If Not String.IsNullOrWhiteSpace(s.Name2) Then
            sb.AppendLine(AlignC & s.Name2)
        End If
        sb.AppendLine(AlignC & s.MailingAddress & ", " & s.MailingZip & " " & s.MailingCity)
        sb.AppendLine(AlignC & s.CompanyNo)
        sb.Append(Reset)
        mPrinter.SetLogo(PrinterLogoLocation.Top, sb.ToString)
    End Sub

End Class
