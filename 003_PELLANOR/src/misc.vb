' Groups small static helpers: an Easter-date calculation, a rule check that compares two property
' values or literals on an object, and expansion of %M, %D and %U codes into short date strings.
' It also pulls an image address out of clipboard HTML, loads images from web, file or data
' addresses, and turns a remote XML rate list into CurrencyRate objects keyed by ISO code. The
' helpers share no state; each reads only its arguments, the current date or the network. Two
' further classes let code ask for a value through a shared event and read the answer back from
' the same event-arguments object.
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing
Imports System.Web
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class Tools

    ''' <summary>
    ''' Holds one currency entry built by ReadCurrencies; ISO is also its key in the dictionary that
    ''' method returns.
    ''' </summary>
    Public Class CurrencyRate

        Public Property ISO As String
        Public Property Name As String
        Public Property Unit As Integer
        Public Property Rate As Decimal


        ''' <summary>
        ''' Anything that converts the object to text shows the name, which is Nothing when the
        ''' source entry had no name element.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class
    ''' <summary>
    ''' Computes Easter using Anonymous Gregorian Computus
    ''' </summary>
    Public Shared Function ComputeEaster(ByVal year As Integer) As Date
        Dim a As Integer = 0
        Dim b As Integer = 0
        Dim c As Integer = 0
        Dim d As Integer = 0
        Dim e As Integer = 0
        Dim f As Integer = 0
        Dim g As Integer = 0
        Dim h As Integer = 0
        Dim i As Integer = 0
        Dim k As Integer = 0
        Dim L As Integer = 0
        Dim m As Integer = 0
        Dim month As Integer = 0
        Dim day As Integer = 0

        ' Each DivRem call returns the quotient and writes the remainder into its last argument: b
        ' is year \ 100 with c as year Mod 100, d is b \ 4 with e as b Mod 4, and i is c \ 4 with
        ' k as c Mod 4. Passing Nothing throws the remainder away.
        a = year Mod 19
        b = Math.DivRem(year, 100, c)
        d = Math.DivRem(b, 4, e)
        f = Math.DivRem((b + 8), 25, Nothing)
        g = Math.DivRem((b - f + 1), 3, Nothing)
        h = ((19 * a) + b - d - g + 15) Mod 30
        i = Math.DivRem(c, 4, k)
        ' For non-negative years the sum cannot drop below zero, because h is at most 29 and k at
        ' most 3 against the constant 32. So Mod always gives 0 to 6, even though VB's Mod keeps
        ' the sign of a negative left operand.
        L = (32 + (2 * e) + (2 * i) - h - k) Mod 7
        m = Math.DivRem((a + (11 * h) + (22 * L)), 451, Nothing)
        ' The quotient is the month and the remainder is one less than the day, hence the
        ' increment below. Worked for 2000: a=5, b=20, c=0, d=5, e=0, f=1, g=6, h=29, i=0, k=0,
        ' L=3, m=0. Then 146 \ 31 gives month 4 with remainder 22, so the result is 23 April 2000.
        month = Math.DivRem((h + L - (7 * m) + 114), 31, day)
        day += 1

        ' New Date throws ArgumentOutOfRangeException for a year outside 1 to 9999.
        Return New Date(year, month, day)
    End Function
    ''' <summary>
    ''' Checks a rule
    ''' </summary>
    ''' <param name="o">Objekt som feltene vist til i RuleField1 og RuleField2</param>
    Public Shared Function CheckRule(ByVal RuleField1 As String, ByVal RuleOperator As RuleOperator, ByVal RuleField2 As String, ByVal o As ObjectBase) As Boolean
        ' An empty first field means there is no rule, so the method returns True. A field
        ' starting with '=' is a literal made of the text after the '='. Any other text names a
        ' property of o, found case-insensitively through ObjectBase.GetItemProperties.
        If RuleField1 <> String.Empty Then
            Try
                Dim Value1 As Object
                If RuleField1.Chars(0) <> "=" Then
                    ' If no property has that name, Find returns Nothing and GetValue throws; the
                    ' Catch below turns that into a True result.
                    Value1 = ObjectBase.GetItemProperties(o.GetType).Find(RuleField1, True).GetValue(o)
                Else
                    Value1 = RuleField1.Substring(1)
                End If
                Dim Value2 As Object
                ' An empty or Nothing RuleField2 makes Chars(0) throw, which also ends in the
                ' final Return True.
                If RuleField2.Chars(0) <> "=" Then
                    Value2 = ObjectBase.GetItemProperties(o.GetType).Find(RuleField2, True).GetValue(o)
                Else
                    Value2 = RuleField2.Substring(1)
                End If

                'Sjekk operator
                Select Case RuleOperator
                    ' Both values are Object, so these comparisons are late-bound and follow VB's
                    ' rules for the runtime types. A literal is always a String, and comparing a
                    ' String with a number converts the string to a number first, while two
                    ' strings compare as text. A failed conversion throws and lands in the Catch.
                    Case Global.PELLANOR.RuleOperator.Equal
                        If Value1 = Value2 Then
                            Return True
                        Else
                            Return False
                        End If
                    Case Global.PELLANOR.RuleOperator.NotEqual
                        If Value1 = Value2 Then
                            Return False
                        Else
                            Return True
                        End If
                    Case Global.PELLANOR.RuleOperator.LessThan
                        If Value1 < Value2 Then
                            Return True
                        Else
                            Return False
                        End If
                    Case Global.PELLANOR.RuleOperator.MoreThan
                        If Value1 > Value2 Then
                            Return True
                        Else
                            Return False
                        End If
                End Select
            Catch ex As Exception

            End Try

        End If
        ' Reached when the rule is empty, when the operator is none of the four handled cases, or
        ' when any step above threw. In each of these cases the rule counts as passed.
        Return True
    End Function
    ''' <summary>
    ''' Replaces TSQL values like "%M+1" etc
    ''' </summary>
    Public Shared Function ReplaceDateCodes(ByVal value As String) As String
        Return ReplaceDateCodes(value, Now)
    End Function
    ''' <summary>
    ''' The same date codes counted from baseDate instead of today, e.g. from a sale's invoice date.
    ''' </summary>
    Public Shared Function ReplaceDateCodes(ByVal value As String, ByVal baseDate As Date) As String
        ' Runs three passes, months first, then days, then work days. Each pass matches the letter
        ' with an optional signed integer and hands the match to its evaluator, which returns
        ' the base date (today in the one-argument form) moved by that count as a short date string in the current culture. For
        ' example '%D-3' becomes the date three days ago and a bare '%U' becomes the base date. Text after
        ' the digits stays in place.
        Return Regex.Replace(
                Regex.Replace(
                    Regex.Replace(value, "%M([+-][0-9][0-9]*)?", Function(m) AddMonthsDelegate(m, baseDate.Date)),
                    "%D([+-][0-9][0-9]*)?", Function(m) AddDaysDelegate(m, baseDate.Date)),
                "%U([+-][0-9][0-9]*)?", Function(m) AddWeekdaysDelegate(m, baseDate.Date))
    End Function
    ''' <summary>
    ''' Evaluator that detects adding months to current date
    ''' </summary>
    Private Shared Function AddMonthsDelegate(ByVal m As Match, ByVal today As Date) As String
        ' Value is '%M' plus the optional count, so a length over two means a count is present.
        ' Substring(2) keeps the sign, so '%M+1' gives '+1' and CInt yields 1. AddMonths clamps
        ' the day, so one month on from 31 January is the last day of February. A count too big
        ' for Integer makes CInt throw out of ReplaceDateCodes.
        If m.Value.Length > 2 Then 'Add months
            Return today.AddMonths(CInt(m.Value.Substring(2))).ToShortDateString
        Else
            Return today.ToShortDateString
        End If
    End Function
    ''' <summary>
    ''' Evaluator that detects adding days to current date
    ''' </summary>
    Private Shared Function AddDaysDelegate(ByVal m As Match, ByVal today As Date) As String
        ' Same layout as the month case; CDbl parses '+7' or '-2' and the date moves by that many
        ' calendar days, weekends included.
        If m.Value.Length > 2 Then 'Add days
            Return today.AddDays(CDbl(m.Value.Substring(2))).ToShortDateString
        Else
            Return today.ToShortDateString
        End If
    End Function
    ''' <summary>
    ''' Steps forward one calendar day at a time and moves any Saturday or Sunday on to the next
    ''' Monday, so each step lands on a weekday. From a Friday, '%U+1' gives Monday and '%U+2' gives
    ''' Tuesday. A zero or negative count runs no steps and returns today, even on a weekend. A
    ''' count Integer.TryParse rejects also gives today.
    ''' </summary>
    Private Shared Function AddWeekdaysDelegate(ByVal m As Match, ByVal today As Date) As String
        If m.Value.Length > 2 Then 'Add work days
            Dim Antall As Integer
            If Integer.TryParse(m.Value.Substring(2), Antall) Then
                Dim d As Date = today
                For i As Integer = 1 To Antall
                    d = d.AddDays(1)
                    If d.DayOfWeek = DayOfWeek.Saturday Then
                        d = d.AddDays(2)
                    ElseIf d.DayOfWeek = DayOfWeek.Sunday Then
                        d = d.AddDays(1)
                    End If
                Next
                Return d.ToShortDateString
            Else
                Return today.ToShortDateString
            End If
        Else
            Return today.ToShortDateString
        End If
    End Function


    ''' <summary>
    ''' GetImgUrlFromHtmlFragment parses out any image URLs from CF_HTML.
    ''' </summary>
    ''' <param name="html">String containing and entire CF_HTML dataobject.</param>
    ''' <returns>Returns a URL of an IMG tag in the HTML fragment.</returns>
    Public Shared Function GetImgUrlFromHtmlFragment(ByVal html As String) As String
        ' Cuts the fragment out of the CF_HTML text by its header offsets and returns the src of
        ' its first img tag, or an empty string when there is none. Input without the fragment
        ' headers throws from getHtmlFragment.
        Dim fragment As String = getHtmlFragment(html)
        Dim imgSrc As String = parseImageSrc(fragment)

        Dim baseURL As String = parseBaseURL(html)

        Return imgSrc
    End Function

    ''' <summary>
    ''' Returns image from URL
    ''' </summary>
    Public Shared Function GetImageFromUrl(ByVal Url As String) As Image
        ' Returns Nothing for any scheme other than http, https, file or data; the scheme check
        ' ignores case.
        Dim img As Image = Nothing
        If Url.ToUpper.StartsWith("HTTP://") OrElse _
            Url.ToUpper.StartsWith("HTTPS://") OrElse _
            Url.ToUpper.StartsWith("FILE://") Then
            Using client As New System.Net.WebClient()
                ' Download or decode failures are swallowed and leave img as Nothing.
                Try
                    ' The MemoryStream is not closed, because GDI+ needs the stream to stay
                    ' readable for the lifetime of an Image made from it.
                    img = Image.FromStream(New MemoryStream(client.DownloadData(Url)))
                Catch ex As Exception

                End Try

                client.Dispose()
            End Using
        ElseIf Url.ToUpper.StartsWith("DATA:") Then
            ' The base64 payload is everything after the first comma, and the media type before it
            ' is not checked. This branch has no Try, so bad base64 or bad image bytes throw to
            ' the caller.
            img = System.Drawing.Image.FromStream(New MemoryStream(Convert.FromBase64String(Url.Substring(Url.IndexOf(",") + 1))))
        End If
        Return img
    End Function

    '/// <summary>
    '/// Given a complete HTML/text string that represents the HTML format onto
    '/// the clipboard, parses out the actual fragment of data that is stored.
    '/// </summary>
    '/// <param name="clipboardHtml">String containing and entire CF_HTML dataobject</param>
    '/// <returns>String containing the literal HTML fragment that is stored</returns>
    Private Shared Function getHtmlFragment( _
        ByVal clipboardHtml As String) As String
        ' The clipboard HTML format begins with 'Name:value' header lines. Multiline lets ^ match
        ' at each line start, and the digits are used as character positions in this string. A
        ' missing header leaves the group empty and Int32.Parse throws FormatException. Example:
        ' StartFragment:150 and EndFragment:230 return the 80 characters from index 150.
        Dim startIndex As Integer = Int32.Parse(Regex.Match(clipboardHtml, "^StartFragment:(\d+)", RegexOptions.Multiline).Groups(1).Value)
        Dim endIndex As Integer = Int32.Parse(Regex.Match(clipboardHtml, "^EndFragment:(\d+)", RegexOptions.Multiline).Groups(1).Value)

        Return clipboardHtml.Substring(startIndex, endIndex - startIndex)
    End Function

    '/// <summary>
    '/// parseImageSrc finds and returns the first IMG tag and parses the SRC attribute.
    '/// </summary>
    '/// <param name="html">String containing an HTML fragment</param>
    '/// <returns>Returns a string containing the ImageURL for the first IMG tag found in
    '/// an HTML fragment. If there're no images or IMG tags with SRC attributes, it returns
    '/// a None string.</returns>
    Private Shared Function parseImageSrc( _
    ByVal html As String) As String
        ' The lazy .*? stops at the first src= after the first <img, and the capture runs to the
        ' next quote of either kind, so <img alt=x src='a.png'> yields a.png. Singleline lets a
        ' tag span line breaks. With no match, Groups(1).Value is an empty string.
        Return Regex.Match(html, "<img.*?src=[""'](.*?)[""'].*>", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Groups(1).Value
    End Function

    Private Shared Function parseBaseURL( _
    ByVal html As String) As String
        Return Regex.Match(html, "http://.*?/", RegexOptions.IgnoreCase).Groups(0).Value
    End Function

    ''' <summary>
    ''' Downloads and parses the rate list on every call; nothing is cached.
    ''' </summary>
    Public Shared Function ReadCurrencies() As Dictionary(Of String, CurrencyRate)
        Dim myXmlDocument As New Xml.XmlDocument
        Try
            myXmlDocument.Load("https://www.dnb.no/portalfront/datafiles/miscellaneous/csv/kursliste_ws.xml")
        Catch ex As Exception
            ' A failed download or parse returns Nothing rather than an empty dictionary, so
            ' callers must check for Nothing.
            Return Nothing
        End Try

        Dim Ret As New Dictionary(Of String, CurrencyRate)


        ' Any other root element yields an empty dictionary.
        If myXmlDocument.DocumentElement.LocalName = "valuta" Then
            For Each n As Xml.XmlNode In myXmlDocument.DocumentElement.ChildNodes
                If n.LocalName = "valutakurs" Then
                    ' Entries without a kode element are skipped. navn and enhet are optional, and
                    ' a missing or unparsable enhet leaves Unit at 0.
                    Dim x As Xml.XmlElement = n("kode")
                    If x IsNot Nothing Then
                        Dim C As New CurrencyRate
                        C.ISO = x.InnerText
                        x = n("navn")
                        If x IsNot Nothing Then
                            C.Name = x.InnerText
                        End If
                        x = n("enhet")
                        If x IsNot Nothing Then
                            Integer.TryParse(x.InnerText, C.Unit)
                        End If
                        x = n("overforsel")
                        If x IsNot Nothing Then
                            ' Only entries that have overforsel with a kjop child are stored.
                            ' Invariant formatting makes a point the decimal separator whatever
                            ' the machine culture, and a failed parse stores a Rate of 0. Storing
                            ' by key means a repeated ISO code replaces the earlier entry, and
                            ' keys compare case-sensitively.
                            x = x("kjop")
                            If x IsNot Nothing Then
                                Decimal.TryParse(x.InnerText, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, C.Rate)
                                Ret(C.ISO) = C
                            End If
                        End If

                    End If
                End If
            Next
        End If
        Return Ret
    End Function
End Class

''' <summary>
''' Carries one request for a value. The asker sets the description and expected type; a handler
''' fills in value and Cancelled, which the asker reads back after the event returns.
''' </summary>
Public Class ValueWantedEventArgs

    Private mDescription As String

    Private mValue As Object
    Private mValueType As Type

    Public Sub New(Description As String, Value As Object, ValueType As Type)
        Me.mDescription = Description
        Me.mValue = Value
        Me.mValueType = ValueType
    End Sub

    ''' <summary>
    ''' Format is the display format of the value (such as "n2"), for the form that asks.
    ''' </summary>
    Public Sub New(Description As String, Value As Object, ValueType As Type, Format As String)
        Me.New(Description, Value, ValueType)
        Me.Format = Format
    End Sub

    Public ReadOnly Property Format As String

    ''' <summary>
    ''' Starts False and stays False when no handler runs.
    ''' </summary>
    Public Cancelled As Boolean

    Public ReadOnly Property Description As String
        Get
            Return Me.mDescription
        End Get
    End Property
    Public Property value As Object
        Get
            Return Me.mValue
        End Get
        Set(value As Object)
            Me.mValue = value
        End Set
    End Property
    Public ReadOnly Property ValueType As Type
        Get
            Return mValueType
        End Get
    End Property

End Class

''' <summary>
''' Shared events let code with no reference to a form ask for input. Any handler subscribed in the
''' process answers by changing the event arguments, and it stays attached until removed.
''' </summary>
Public Class UserInput
    Public Shared Event ValueWanted(sender As Object, e As ValueWantedEventArgs)

    Public Shared Event ValuesWanted(sender As Object, e As List(Of ValueWantedEventArgs))
    ''' <summary>
    ''' VB lets only the declaring class raise its event, so other code calls this. Handlers run
    ''' synchronously before it returns; with none attached, e comes back unchanged.
    ''' </summary>
    Public Shared Sub RaiseValueWanted(ByVal sender As Object, ByVal e As ValueWantedEventArgs)
        RaiseEvent ValueWanted(sender, e)
    End Sub
End Class
