' Holds process-wide regional settings in shared fields: currency symbol, ISO code and placement,
' coin limits, banknote list, print culture and phone-number format. The shared constructor loads
' them from the RegionalInfo and Denominations tables through ReLoad and falls back to Norwegian
' krone defaults if that throws. Save writes everything back with an update-then-insert per row.
' Notes is worked out from Denominations and LargestCoin by GenerateNotes after a load or save,
' while InitNok and InitEur set a fixed note list directly. PrintCulture and PrintCultureInfo are
' kept in step by the PrintCulture setter.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.Globalization

Public Class RegionalInfo
    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum CurrencyPlacementEnum
        [NotVisible] = 0
        [Front]
        [Back]
    End Enum
#Region "Members"

    ''' <summary>
    ''' Maps each face value to its display name. mNotes holds at most five note values.
    ''' </summary>
    Private Shared mDenominations As Dictionary(Of Decimal, String)
    ''' <summary>
    ''' These starting values match ReLoad's null defaults (10 and 1), but InitNok sets LargestCoin
    ''' to 20.
    ''' </summary>
    Private Shared mLargestCoin As Decimal = 10
    Private Shared mSmallestCoin As Decimal = 1
    Private Shared mNotes As Decimal()

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the shared dictionary itself, so entries changed through it are what Save writes
    ''' back.
    ''' </summary>
    Public Shared ReadOnly Property Denominations As Dictionary(Of Decimal, String)
        Get
            Return mDenominations
        End Get
    End Property

    Public Shared Property LargestCoin As Decimal
        Get
            Return mLargestCoin
        End Get
        Set(ByVal value As Decimal)
            mLargestCoin = value
        End Set
    End Property

    Public Shared Property SmallestCoin As Decimal
        Get
            Return mSmallestCoin
        End Get
        Set(ByVal value As Decimal)
            mSmallestCoin = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared array itself. It has five slots when filled by GenerateNotes, and unused
    ''' slots are zero.
    ''' </summary>
    Public Shared ReadOnly Property Notes As Decimal()
        Get
            Return mNotes
        End Get
    End Property

    Public Shared Property LocalCurrencyISO As String = "NOK"

    Private Shared mLocalCurrency As String = "Kr"

    Public Shared Property LocalCurrency As String
        Get
            Return mLocalCurrency
        End Get
        Set(ByVal value As String)
            mLocalCurrency = value
        End Set
    End Property

    Private Shared mLocalCurrencyPlacement As CurrencyPlacementEnum = CurrencyPlacementEnum.NotVisible
    Public Shared Property LocalCurrencyPlacement As CurrencyPlacementEnum
        Get
            Return mLocalCurrencyPlacement
        End Get
        Set(ByVal value As CurrencyPlacementEnum)
            mLocalCurrencyPlacement = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Norwegian Bokmål and is replaced only through the PrintCulture setter.
    ''' </summary>
    Private Shared mPrintCultureInfo As CultureInfo = CultureInfo.GetCultureInfo("NB-no")
    Public Shared ReadOnly Property PrintCultureInfo As CultureInfo
        Get
            Return mPrintCultureInfo
        End Get
    End Property

    Private Shared mPrintCulture As InvoiceLanguage = InvoiceLanguage.Norwegian
    Public Shared Property PrintCulture As InvoiceLanguage
        Get
            Return mPrintCulture
        End Get
        Set(ByVal value As InvoiceLanguage)
            mPrintCulture = value
            ' GetCultureInfo returns the current culture for InvoiceLanguage.RegionalInfo and for
            ' unknown values. So setting PrintCulture to one of those changes mPrintCulture but
            ' keeps the previous culture info.
            mPrintCultureInfo = GetCultureInfo(mPrintCulture)
        End Set
    End Property

    Public Shared Property MobileNumberLength As Integer = 8
    Public Shared Property CountryCallingCode As String = "47"
#End Region

#Region "StaticMethods"

    ''' <summary>
    ''' Any exception from ReLoad, such as an unreachable database, leaves NOK defaults.
    ''' MobileNumberLength and CountryCallingCode keep whatever they held before the failure.
    ''' </summary>
    Shared Sub New()
        Try
            ReLoad()
        Catch ex As Exception
            InitNok()
            PrintCulture = InvoiceLanguage.Norwegian
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the denominations and the currency fields, with fixed notes instead of
    ''' GenerateNotes. Print culture, mobile number length and calling code are left alone.
    ''' </summary>
    Public Shared Sub InitNok()
        mDenominations = New Dictionary(Of Decimal, String)
        mDenominations.Add(1000, "1000 lapper")
        mDenominations.Add(500, "500 lapper")
        mDenominations.Add(200, "200 lapper")
        mDenominations.Add(100, "100 lapper")
        mDenominations.Add(50, "50 lapper")
        mDenominations.Add(20, "20 kroner")
        mDenominations.Add(10, "10 kroner")
        mDenominations.Add(5, "5 kroner")
        mDenominations.Add(1, "1 kroner")
        mNotes = New Decimal() {50, 100, 200, 500, 1000}
        mLargestCoin = 20
        mSmallestCoin = 1
        mLocalCurrency = "Kr"
        LocalCurrencyISO = "NOK"
        mLocalCurrencyPlacement = CurrencyPlacementEnum.NotVisible
    End Sub

    ''' <summary>
    ''' Euro denominations down to one cent, with the currency symbol placed after the amount. Like
    ''' InitNok, it leaves print culture and phone settings unchanged.
    ''' </summary>
    Public Shared Sub InitEur()
        mDenominations = New Dictionary(Of Decimal, String)
        mDenominations.Add(500, "500 €")
        mDenominations.Add(200, "200 €")
        mDenominations.Add(100, "100 €")
        mDenominations.Add(50, "50 €")
        mDenominations.Add(20, "20 €")
        mDenominations.Add(10, "10 €")
        mDenominations.Add(5, "5 €")
        mDenominations.Add(2, "2 €")
        mDenominations.Add(1, "1 €")
        mDenominations.Add(CDec(0.50), "50 ¢")
        mDenominations.Add(CDec(0.20), "20 ¢")
        mDenominations.Add(CDec(0.10), "10 ¢")
        mDenominations.Add(CDec(0.05), "5 ¢")
        mDenominations.Add(CDec(0.02), "2 ¢")
        mDenominations.Add(CDec(0.01), "1 ¢")
        mNotes = New Decimal() {5, 10, 20, 50, 100}
        mLargestCoin = CDec(2)
        mSmallestCoin = CDec(0.01)
        mLocalCurrency = "€"
        LocalCurrencyISO = "EUR"
        mLocalCurrencyPlacement = CurrencyPlacementEnum.Back
    End Sub

    ''' <summary>
    ''' Sorts the face values in ascending order and takes the first five that are strictly larger
    ''' than LargestCoin. With the NOK set and LargestCoin 20, that gives 50, 100, 200, 500, 1000.
    ''' With LargestCoin 10, it gives 20, 50, 100, 200, 500 and leaves 1000 out. With fewer than
    ''' five candidates, the remaining slots stay 0.
    ''' </summary>
    Private Shared Sub GenerateNotes()
        mNotes = New Decimal(4) {}
        Dim NoteCount As Integer = 0
        Dim List As New List(Of Decimal)(Denominations.Keys)
        List.Sort()
        For Each Denomination As Decimal In List
            If mLargestCoin < Denomination Then
                mNotes(NoteCount) = Denomination
                NoteCount += 1
                If NoteCount = 5 Then
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets to NOK values and Norwegian printing without touching the database.
    ''' </summary>
    Public Shared Sub Clear()
        InitNok()
        PrintCulture = InvoiceLanguage.Norwegian
    End Sub

    ''' <summary>
    ''' Load all regionalinformation.
    ''' </summary>
    Public Shared Sub ReLoad()

        ' Opens its own connection, so it does not depend on any other connection being open. Only
        ' the first RegionalInfo row is read.
        Using SqlCon As SqlConnection = New SqlConnection(Database.CurrentDatabase)
            SqlCon.Open()
            Dim Reader As SqlDataReader
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()
            SqlCmd.CommandText = "select LocalCurrency, LocalCurrencyPlacement, LargestCoin, SmallestCoin, PrintCulture, LocalCurrencyISO, MobileNumberLength, CountryCallingCode from RegionalInfo"
            Reader = SqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            ' An empty RegionalInfo table resets everything to defaults through Clear and skips
            ' the denomination query.
            If Reader.HasRows Then
                Reader.Read()
                If Reader.IsDBNull(0) Then
                    mLocalCurrency = "Kr"
                Else
                    mLocalCurrency = Reader.GetString(0)
                End If
                If Reader.IsDBNull(1) Then
                    mLocalCurrencyPlacement = CurrencyPlacementEnum.NotVisible
                Else
                    mLocalCurrencyPlacement = CType(Reader.GetInt32(1), CurrencyPlacementEnum)
                End If
                If Reader.IsDBNull(2) Then
                    mLargestCoin = 10
                Else
                    mLargestCoin = Reader.GetDecimal(2)
                End If
                If Reader.IsDBNull(3) Then
                    mSmallestCoin = 1
                Else
                    mSmallestCoin = Reader.GetDecimal(3)
                End If
                If Reader.IsDBNull(4) Then
                    PrintCulture = InvoiceLanguage.Norwegian
                Else
                    ' Assigns through the property rather than the field so that PrintCultureInfo
                    ' is refreshed too.
                    PrintCulture = CType(Reader.GetInt32(4), InvoiceLanguage)
                End If

                If Reader.IsDBNull(5) Then
                    LocalCurrencyISO = "NOK"
                Else
                    LocalCurrencyISO = Reader.GetString(5)
                End If
                If Reader.IsDBNull(6) Then
                    MobileNumberLength = 8
                Else
                    MobileNumberLength = Reader.GetInt32(6)
                End If
                If Reader.IsDBNull(7) Then
                    CountryCallingCode = "47"
                Else
                    CountryCallingCode = Reader.GetString(7)
                End If

            Else
                Reader.Close()
                SqlCon.Close()
                Clear()
                Return
            End If
            Reader.Close()
            ' Rows with a null value or name are skipped. Two rows with the same value make Add
            ' throw, which the shared constructor turns into NOK defaults.
            SqlCmd.CommandText = "Select Value, Name from Denominations order by value desc"
            Reader = SqlCmd.ExecuteReader()
            If Reader.HasRows Then
                mDenominations = New Dictionary(Of Decimal, String)
                While Reader.Read()
                    If (Not Reader.IsDBNull(0)) AndAlso (Not Reader.IsDBNull(1)) Then
                        mDenominations.Add(Reader.GetDecimal(0), Reader.GetString(1))
                    End If
                End While
                ' Notes is derived from the LargestCoin just loaded, so the order of these steps
                ' matters.
                GenerateNotes()
            Else
                ' An empty Denominations table calls InitNok. That also overwrites the currency
                ' symbol, ISO code, placement and coin limits read above with NOK values.
                InitNok()
            End If
            SqlCon.Close()

        End Using

    End Sub

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so it rewrites every RegionalInfo row. A single row is
    ''' inserted only when the table was empty.
    ''' </summary>
    Public Shared Sub Save()
        Using SqlCon As SqlConnection = New SqlConnection(Database.CurrentDatabase)
            SqlCon.Open()
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()
            SqlCmd.CommandText = "Update  RegionalInfo set LocalCurrency=@LocalCurrency, LocalCurrencyPlacement=@LocalCurrencyPlacement, LargestCoin=@LargestCoin, SmallestCoin=@SmallestCoin, PrintCulture=@PrintCulture, LocalCurrencyISO=@LocalCurrencyISO, MobileNumberLength=@MobileNumberLength, CountryCallingCode=@CountryCallingCode"
            SqlCmd.Parameters.AddWithValue("LocalCurrency", mLocalCurrency)
            SqlCmd.Parameters.AddWithValue("LocalCurrencyPlacement", mLocalCurrencyPlacement)
            SqlCmd.Parameters.AddWithValue("LargestCoin", mLargestCoin)
            SqlCmd.Parameters.AddWithValue("SmallestCoin", mSmallestCoin)
            SqlCmd.Parameters.AddWithValue("PrintCulture", mPrintCulture)
            SqlCmd.Parameters.AddWithValue("LocalCurrencyISO", RegionalInfo.LocalCurrencyISO)
            SqlCmd.Parameters.AddWithValue("MobileNumberLength", RegionalInfo.MobileNumberLength)
            SqlCmd.Parameters.AddWithValue("CountryCallingCode", RegionalInfo.CountryCallingCode)
            If SqlCmd.ExecuteNonQuery() = 0 Then
                SqlCmd.CommandText = "Insert into RegionalInfo (LocalCurrency, LocalCurrencyPlacement, LargestCoin, SmallestCoin, PrintCulture, LocalCurrencyISO, MobileNumberLength, CountryCallingCode) values (@LocalCurrency, @LocalCurrencyPlacement, @LargestCoin, @SmallestCoin, @PrintCulture, @LocalCurrencyISO, @MobileNumberLength, @CountryCallingCode)"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCmd.Dispose()
            SqlCmd = SqlCon.CreateCommand()
            ' Upserts one row per dictionary entry, switching the command text to INSERT and back
            ' for each missing value. Table rows whose value is no longer in the dictionary are
            ' left in place.
            SqlCmd.CommandText = "update Denominations set Name=@Name where value=@value"
            SqlCmd.Parameters.Add("value", SqlDbType.Decimal)
            SqlCmd.Parameters.Add("name", SqlDbType.VarChar)
            For Each D As KeyValuePair(Of Decimal, String) In mDenominations
                SqlCmd.Parameters("value").Value = D.Key
                SqlCmd.Parameters("name").Value = D.Value
                If SqlCmd.ExecuteNonQuery() = 0 Then
                    SqlCmd.CommandText = "Insert into Denominations (value, name) values (@value, @name)"
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.CommandText = "update Denominations set Name=@Name where value=@value"
                End If
            Next
            SqlCmd.Dispose()
            SqlCon.Close()
            SqlCon.Dispose()
            ' Notes is recomputed from the saved set. After InitEur and Save, LargestCoin 2 gives
            ' 5, 10, 20, 50, 100.
            GenerateNotes()
        End Using
    End Sub

    ''' <summary>
    ''' Maps each invoice language to a culture. RegionalInfo and any unlisted value return the
    ''' current print culture.
    ''' </summary>
    Public Shared Function GetCultureInfo(value As InvoiceLanguage) As CultureInfo
        Select Case value
            Case InvoiceLanguage.RegionalInfo
                Return mPrintCultureInfo
            Case InvoiceLanguage.Norwegian
                Return CultureInfo.GetCultureInfo("NB-no")
            Case InvoiceLanguage.Norwegian_Nynorsk
                Return CultureInfo.GetCultureInfo("NN-no")
            Case InvoiceLanguage.English
                Return CultureInfo.GetCultureInfo("en-GB")
            Case InvoiceLanguage.Spanish
                Return CultureInfo.GetCultureInfo("es-ES")
            Case InvoiceLanguage.Swedish
                Return CultureInfo.GetCultureInfo("sv-SE")
            Case InvoiceLanguage.EnglishIsoDate
                ' Cultures from GetCultureInfo are read-only, so en-GB is cloned and given a
                ' cloned invariant date format before it is edited. The "/" in ShortDatePattern is
                ' replaced by the "-" date separator, which gives a year-month-day layout with
                ' hyphens and 24-hour times.
                Dim cultureTemp As CultureInfo = DirectCast(CultureInfo.GetCultureInfo("en-GB").Clone(), CultureInfo)
                cultureTemp.DateTimeFormat = DirectCast(DateTimeFormatInfo.InvariantInfo.Clone(), DateTimeFormatInfo)
                With cultureTemp.DateTimeFormat
                    .DateSeparator = "-"
                    .ShortDatePattern = "yyyy/MM/dd"
                    .FirstDayOfWeek = DayOfWeek.Monday
                    .CalendarWeekRule = CalendarWeekRule.FirstFourDayWeek
                    .LongTimePattern = "HH:mm:ss"
                    .ShortTimePattern = "HH:mm"
                    .TimeSeparator = ":"
                End With
                Return cultureTemp
            Case Else
                Return mPrintCultureInfo
        End Select
    End Function

#End Region

End Class
