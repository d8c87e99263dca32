' Holds process-wide regional settings in shared fields: currency symbol and ISO code, symbol
' placement, coin limits, note and denomination lists, print culture and phone number format. The
' shared constructor runs ReLoad once, on first use, after the field initializers at the bottom
' have set their defaults. ReLoad reads the single RegionalInfo row first and the Denominations
' table second, because GenerateNotes picks notes by comparing against the LargestCoin just
' loaded. Save writes the same values back, updating existing rows and inserting a row when an
' update touches nothing. The PrintCulture setter keeps PrintCultureInfo in step with the chosen
' language.
Imports PELLANOR.Database
Imports System.Data
Imports System.Data.SqlClient

Public Class RegionalInfo

#Region " Constructor "

    ''' <summary>
    ''' Any failure in ReLoad is caught here, including a failed connection or a duplicate
    ''' denomination value. The class then falls back to NOK settings and Norwegian printing
    ''' instead of failing type initialization.
    ''' </summary>
    Shared Sub New()
        Try
            ReLoad()
        Catch ex As Exception
            InitNok()
            PrintCulture = InvoiceLanguage.Norwegian
        End Try
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the live shared dictionary, not a copy. Changes made through it alter what Save
    ''' writes, but Notes only changes once GenerateNotes runs.
    ''' </summary>
    Public Shared ReadOnly Property Denominations() As Dictionary(Of Decimal, String)
        Get
            Return mDenominations
        End Get
    End Property

    ''' <summary>
    ''' Setting this does not rebuild Notes. Notes are only recomputed in ReLoad (when
    ''' denominations exist) and in Save.
    ''' </summary>
    Public Shared Property LargestCoin() As Decimal
        Get
            Return mLargestCoin
        End Get
        Set(ByVal Value As Decimal)
            mLargestCoin = Value
        End Set
    End Property

    Public Shared Property SmallestCoin() As Decimal
        Get
            Return mSmallestCoin
        End Get
        Set(ByVal Value As Decimal)
            mSmallestCoin = Value
        End Set
    End Property

    ''' <summary>
    ''' Always five slots. When fewer than five denominations exceed LargestCoin, the unused
    ''' slots stay 0 from the ReDim.
    ''' </summary>
    Public Shared ReadOnly Property Notes() As Decimal()
        Get
            Return mNotes
        End Get
    End Property

    Shared _LocalCurrencyISO As String = "NOK"
    'Currency code for the local currency
    Public Shared Property LocalCurrencyISO() As String
        Get
            Return _LocalCurrencyISO
        End Get
        Set(ByVal Value As String)
            _LocalCurrencyISO = Value
        End Set
    End Property

    ''' <summary>
    ''' The symbol shown with amounts, such as "Kr" or "€". The ISO code is held separately in
    ''' LocalCurrencyISO.
    ''' </summary>
    Public Shared Property LocalCurrency() As String
        Get
            Return mLocalCurrency
        End Get
        Set(ByVal Value As String)
            mLocalCurrency = Value
        End Set
    End Property

    Public Shared Property LocalCurrencyPlacement() As CurrencyPlacementEnum
        Get
            Return mLocalCurrencyPlacement
        End Get
        Set(ByVal Value As CurrencyPlacementEnum)
            mLocalCurrencyPlacement = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the database as an integer, and ReLoad converts the column with CType.
    ''' </summary>
    <ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum CurrencyPlacementEnum
        NotVisible = 0
        Front = 1
        Back = 2
    End Enum

    Public Shared ReadOnly Property PrintCultureInfo() As System.Globalization.CultureInfo
        Get
            Return mPrintCultureInfo
        End Get
    End Property

    ''' <summary>
    ''' Setting a value that GetCultureInfo does not map, or RegionalInfo, returns the current
    ''' mPrintCultureInfo. In that case only the enum value changes and the culture stays as it
    ''' was.
    ''' </summary>
    Public Shared Property PrintCulture() As InvoiceLanguage
        Get
            Return mPrintCulture
        End Get
        Set(ByVal Value As InvoiceLanguage)
            mPrintCulture = Value
            mPrintCultureInfo = GetCultureInfo(mPrintCulture)
        End Set
    End Property

    Shared _MobileNumberLength As Integer = 8
    Public Shared Property MobileNumberLength() As Integer
        Get
            Return _MobileNumberLength
        End Get
        Set(ByVal Value As Integer)
            _MobileNumberLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as a string of digits without a leading plus sign; the default is "47".
    ''' </summary>
    Shared _CountryCallingCode As String = "47"
    ''' <summary>
    ''' Calling code
    ''' </summary>
    Public Shared Property CountryCallingCode() As String
        Get
            Return _CountryCallingCode
        End Get
        Set(ByVal Value As String)
            _CountryCallingCode = Value
        End Set
    End Property

#End Region

#Region " Methods "
#Region " Public "

    ''' <summary>
    ''' Replaces the dictionary and the note array with fixed NOK values and resets the currency
    ''' fields. It leaves PrintCulture, MobileNumberLength and CountryCallingCode untouched.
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
        ' ReDim with upper bound 4 creates five elements, indexes 0 to 4.
        ReDim mNotes(4)
        mNotes(0) = 50
        mNotes(1) = 100
        mNotes(2) = 200
        mNotes(3) = 500
        mNotes(4) = 1000
        mLargestCoin = 20
        mSmallestCoin = 1
        mLocalCurrency = "Kr"
        LocalCurrencyISO = "NOK"
        mLocalCurrencyPlacement = CurrencyPlacementEnum.NotVisible
    End Sub

    ''' <summary>
    ''' The notes here are a fixed list, not derived: 200 and 500 are in the dictionary but not
    ''' in Notes. Calling GenerateNotes afterwards with LargestCoin 2 would give 5, 10, 20, 50
    ''' and 100.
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
        mDenominations.Add(0.5D, "50 ¢")
        mDenominations.Add(0.2D, "20 ¢")
        mDenominations.Add(0.1D, "10 ¢")
        mDenominations.Add(0.05D, "5 ¢")
        mDenominations.Add(0.02D, "2 ¢")
        mDenominations.Add(0.01D, "1 ¢")
        ReDim mNotes(4)
        mNotes(0) = 5
        mNotes(1) = 10
        mNotes(2) = 20
        mNotes(3) = 50
        mNotes(4) = 100
        mLargestCoin = 2
        mSmallestCoin = 0.01D
        mLocalCurrency = "€"
        LocalCurrencyISO = "EUR"
        mLocalCurrencyPlacement = CurrencyPlacementEnum.Back
    End Sub

    ''' <summary>
    ''' Takes the five smallest denominations strictly above mLargestCoin. For example, NOK
    ''' values with LargestCoin 20 sort to 1, 5, 10, 20, 50, 100, 200, 500, 1000 and give 50,
    ''' 100, 200, 500, 1000. With LargestCoin 10 the notes become 20, 50, 100, 200, 500, and
    ''' 1000 is dropped.
    ''' </summary>
    Private Shared Sub GenerateNotes()
        ReDim mNotes(4)
        Dim no As Integer = 0

        ' The keys are copied into a list and sorted because a Dictionary's key order is not a
        ' sort order.
        Dim tmp As New Generic.List(Of Decimal)(Denominations.Keys)
        tmp.Sort()
        For Each denomination As Decimal In tmp
            If denomination > mLargestCoin Then
                mNotes(no) = denomination
                no += 1
                If no = 5 Then Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets only the in-memory settings; nothing is written to the database until Save is
    ''' called.
    ''' </summary>
    Public Shared Sub Clear()
        InitNok()
        PrintCulture = InvoiceLanguage.Norwegian
    End Sub
    ''' <summary>
    ''' Each NULL column falls back to its own default. Note that a NULL LargestCoin gives 10,
    ''' while InitNok uses 20.
    ''' </summary>
    Public Shared Sub ReLoad()
        Using sqlcon As New SqlConnection(CurrentDatabase)
            sqlcon.Open()
            Dim SqlCommand As SqlCommand = sqlcon.CreateCommand
            SqlCommand.CommandText = "select LocalCurrency, LocalCurrencyPlacement, LargestCoin, SmallestCoin, PrintCulture, LocalCurrencyISO, MobileNumberLength, CountryCallingCode from RegionalInfo"
            ' SingleRow reads just the first row, so any extra RegionalInfo rows are ignored.
            Dim reader As SqlDataReader = SqlCommand.ExecuteReader(CommandBehavior.SingleRow)
            If reader.HasRows Then
                reader.Read()
                If reader.IsDBNull(0) Then
                    mLocalCurrency = "Kr"
                Else
                    mLocalCurrency = CStr(reader.GetString(0))
                End If

                If reader.IsDBNull(1) Then
                    mLocalCurrencyPlacement = CurrencyPlacementEnum.NotVisible
                Else
                    mLocalCurrencyPlacement = CType(reader.GetInt32(1), CurrencyPlacementEnum)
                End If

                If reader.IsDBNull(2) Then
                    mLargestCoin = 10
                Else
                    mLargestCoin = reader.GetDecimal(2)
                End If
                If reader.IsDBNull(3) Then
                    mSmallestCoin = 1
                Else
                    mSmallestCoin = reader.GetDecimal(3)
                End If
                If reader.IsDBNull(4) Then
                    ' Goes through the property rather than the field, so PrintCultureInfo is
                    ' recomputed too.
                    PrintCulture = InvoiceLanguage.Norwegian
                Else
                    PrintCulture = CType(reader.GetInt32(4), InvoiceLanguage)
                End If
                If reader.IsDBNull(5) Then
                    LocalCurrencyISO = "NOK"
                Else
                    LocalCurrencyISO = reader.GetString(5)
                End If
                If reader.IsDBNull(6) Then
                    MobileNumberLength = 8
                Else
                    MobileNumberLength = reader.GetInt32(6)
                End If
                If reader.IsDBNull(7) Then
                    CountryCallingCode = "47"
                Else
                    CountryCallingCode = reader.GetString(7)
                End If
            Else
                ' With no settings row, Clear applies the NOK defaults, including
                ' denominations, and the method returns early; the Using block still disposes
                ' the connection. MobileNumberLength and CountryCallingCode keep whatever
                ' values they already had.
                reader.Close()
                sqlcon.Close()
                Clear()
                Exit Sub
            End If

            reader.Close()


            ' Rows with a NULL value or name are skipped. A repeated value makes
            ' Dictionary.Add throw, which sends the shared constructor to its NOK fallback.
            SqlCommand.CommandText = "Select Value, Name from Denominations order by value desc"
            reader = SqlCommand.ExecuteReader
            If reader.HasRows Then
                mDenominations = New Dictionary(Of Decimal, String)
                Do While reader.Read
                    If (Not reader.IsDBNull(0)) AndAlso (Not reader.IsDBNull(1)) Then
                        mDenominations.Add(reader.GetDecimal(0), reader.GetString(1))
                    End If
                Loop
                ' Runs after the RegionalInfo row has been read, so notes are chosen against
                ' the loaded LargestCoin.
                GenerateNotes()
            Else
                ' An empty Denominations table makes InitNok overwrite the currency symbol,
                ' ISO code, placement and coin limits just read from RegionalInfo.
                InitNok()
            End If

            sqlcon.Close()
        End Using

    End Sub

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so it sets every RegionalInfo row; only when zero rows
    ''' are affected is one inserted. Denominations are written as an upsert keyed by value.
    ''' Table rows whose value is not in the dictionary are left as they are.
    ''' </summary>
    Public Shared Sub [Save]()
        Using sqlcon As New SqlConnection(CurrentDatabase)
            sqlcon.Open()
            Dim sqlcommand As SqlCommand = sqlcon.CreateCommand
            sqlcommand.CommandText = "Update  RegionalInfo set LocalCurrency=@LocalCurrency, LocalCurrencyPlacement=@LocalCurrencyPlacement, LargestCoin=@LargestCoin, SmallestCoin=@SmallestCoin, PrintCulture=@PrintCulture, LocalCurrencyISO=@LocalCurrencyISO, MobileNumberLength=@MobileNumberLength, CountryCallingCode=@CountryCallingCode"
            sqlcommand.Parameters.AddWithValue("LocalCurrency", mLocalCurrency)
            ' Enum values are passed as-is, so the parameter takes the enum's underlying
            ' integer type, matching how ReLoad reads the column back.
            sqlcommand.Parameters.AddWithValue("LocalCurrencyPlacement", mLocalCurrencyPlacement)
            sqlcommand.Parameters.AddWithValue("LargestCoin", mLargestCoin)
            sqlcommand.Parameters.AddWithValue("SmallestCoin", mSmallestCoin)
            sqlcommand.Parameters.AddWithValue("PrintCulture", mPrintCulture)
            sqlcommand.Parameters.AddWithValue("LocalCurrencyISO", LocalCurrencyISO)
            sqlcommand.Parameters.AddWithValue("MobileNumberLength", MobileNumberLength)
            sqlcommand.Parameters.AddWithValue("CountryCallingCode", CountryCallingCode)
            If sqlcommand.ExecuteNonQuery() = 0 Then
                'Må opprette regionalInfo
                sqlcommand.CommandText = "Insert into RegionalInfo (LocalCurrency, LocalCurrencyPlacement, LargestCoin, SmallestCoin, PrintCulture, LocalCurrencyISO, MobileNumberLength, CountryCallingCode) values (@LocalCurrency, @LocalCurrencyPlacement, @LargestCoin, @SmallestCoin, @PrintCulture, @LocalCurrencyISO, @MobileNumberLength, @CountryCallingCode)"
                sqlcommand.ExecuteNonQuery()
            End If
            sqlcommand.Dispose()

            sqlcommand = sqlcon.CreateCommand
            sqlcommand.CommandText = "update Denominations set Name=@Name where value=@value"
            sqlcommand.Parameters.Add("value", SqlDbType.Decimal)
            sqlcommand.Parameters.Add("name", SqlDbType.VarChar)
            For Each denomination As KeyValuePair(Of Decimal, String) In mDenominations
                sqlcommand.Parameters.Item("value").Value = denomination.Key
                sqlcommand.Parameters.Item("name").Value = denomination.Value
                If sqlcommand.ExecuteNonQuery() = 0 Then
                    'Må opprette valuta
                    sqlcommand.CommandText = "Insert into Denominations (value, name) values (@value, @name)"
                    sqlcommand.ExecuteNonQuery()
                    sqlcommand.CommandText = "update Denominations set Name=@Name where value=@value"
                End If
            Next
            sqlcommand.Dispose()
            sqlcon.Close()
            sqlcon.Dispose()
            ' Rebuilds Notes from the dictionary and LargestCoin as they were just saved.
            GenerateNotes()
        End Using
    End Sub

    ''' <summary>
    ''' CultureInfo.GetCultureInfo returns shared read-only instances, which suits the fixed
    ''' languages.
    ''' </summary>
    Public Shared Function GetCultureInfo(ByVal value As InvoiceLanguage) As System.Globalization.CultureInfo
        Select Case value
            ' RegionalInfo and any unmapped value both return the current print culture. That
            ' is what makes the PrintCulture setter leave the culture unchanged for them.
            Case InvoiceLanguage.RegionalInfo
                Return mPrintCultureInfo
            Case InvoiceLanguage.Norwegian
                Return System.Globalization.CultureInfo.GetCultureInfo("NB-no")
            Case InvoiceLanguage.Norwegian_Nynorsk
                Return System.Globalization.CultureInfo.GetCultureInfo("NN-no")
            Case InvoiceLanguage.English
                Return System.Globalization.CultureInfo.GetCultureInfo("en-GB")
            Case InvoiceLanguage.Spanish
                Return System.Globalization.CultureInfo.GetCultureInfo("es-ES")
            Case InvoiceLanguage.Swedish
                Return System.Globalization.CultureInfo.GetCultureInfo("sv-SE")
            Case InvoiceLanguage.EnglishIsoDate
                ' The cached culture is read-only, so it is cloned first to get a copy whose
                ' formats can be changed.
                Dim format As System.Globalization.CultureInfo = CType(System.Globalization.CultureInfo.GetCultureInfo("en-GB").Clone, Globalization.CultureInfo)
                format.DateTimeFormat = CType(System.Globalization.DateTimeFormatInfo.InvariantInfo.Clone, System.Globalization.DateTimeFormatInfo)
                format.DateTimeFormat.DateSeparator = "-"
                ' The "/" in the pattern is the date separator placeholder, which is set to
                ' "-" above. Short dates therefore print as year-month-day joined by hyphens.
                format.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
                format.DateTimeFormat.FirstDayOfWeek = DayOfWeek.Monday
                format.DateTimeFormat.CalendarWeekRule = Globalization.CalendarWeekRule.FirstFourDayWeek
                format.DateTimeFormat.LongTimePattern = "HH:mm:ss"
                format.DateTimeFormat.ShortTimePattern = "HH:mm"
                format.DateTimeFormat.TimeSeparator = ":"
                Return format
            Case InvoiceLanguage.Chinese
                Return System.Globalization.CultureInfo.GetCultureInfo("zh-Hans")

            Case Else
                Return mPrintCultureInfo
        End Select
    End Function

#End Region
#Region " Private "

#End Region
#End Region

#Region " Member variables "
    ''' <summary>
    ''' These initializers run before the shared constructor body, so ReLoad and its fallback
    ''' start from these values.
    ''' </summary>
    Private Shared mDenominations As Dictionary(Of Decimal, String)
    Private Shared mLargestCoin As Decimal = 10
    Private Shared mSmallestCoin As Decimal = 1
    Private Shared mNotes() As Decimal
    Private Shared mLocalCurrency As String = "Kr"
    Private Shared mLocalCurrencyPlacement As CurrencyPlacementEnum = CurrencyPlacementEnum.NotVisible
    ''' <summary>
    ''' Must hold a culture before ReLoad runs, because GetCultureInfo returns this field for
    ''' RegionalInfo or an unmapped language.
    ''' </summary>
    Private Shared mPrintCultureInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("NB-no")
    Private Shared mPrintCulture As InvoiceLanguage = InvoiceLanguage.Norwegian

#End Region
End Class
