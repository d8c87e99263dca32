Imports System.ComponentModel
Imports PELLANOR
Imports PELLANOR.IObjectBase
''' <summary>
''' Currency used in for example counting money. 
''' </summary>
<ALTALIOClass("Name,ISO,ExchangeRate", "Name")> _
Public Class Currency
    Inherits ObjectBase

#Region "Properties"
    Private mAccountingCurrencyCode As String
    Private mIBAN As String
    Private mBIC As String
    Private mName As String
	Private mISO As String
	Private mExchangeRate As Decimal
	Private mExchangeUnit As Integer
	Private mSmallestDenomination As Decimal
	Private mAccount As Integer
#End Region

#Region "Constructors"
	Public Sub New()
		MyBase.Init()
	End Sub

	''' <summary>
	''' Creates or loads a Currency object filtered by its ID.
	''' </summary>
	''' <param name="ID">CurrencyID in db.</param>
	Public Sub New(ByVal ID As Integer)
		' An ID of 0, or an ID with no matching row, gives an empty currency with default values.
		' A found row is filled entirely by FetchMe.
		If ID <> 0 AndAlso FetchMe(Nothing, "CurrencyID=" & ID, True) Then
		Else : MyBase.Init()
		End If
	End Sub

    ''' <summary>
    ''' The new currency keeps ID 0, so the first save inserts it.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.Init()

        mName = Name
    End Sub
#End Region

#Region "Standard Template Stuff"

    <ALTALIOAttribute(PropertyType.SingleValue, "", 100, "Valuta")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then OnPropertyChange("Name")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "", 50, "ISO")>
	Public Property ISO() As String
		Get
			Return mISO
		End Get
		Set(ByVal value As String)
			If ChangeProperty(mISO, value) Then OnPropertyChange("ISO")
		End Set
	End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "0.0000", 50, "Kurs")>
    Public Property ExchangeRate() As Decimal
        Get
            Return mExchangeRate
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mExchangeRate, value) Then OnPropertyChange("ExchangeRate")
        End Set
    End Property
	<ALTALIOAttribute(PropertyType.SingleValue, "", 40, "Pr")>
	Public Property ExchangeUnit() As Integer
		Get
			Return mExchangeUnit
		End Get
		Set(ByVal value As Integer)
			If ChangeProperty(mExchangeUnit, value) Then OnPropertyChange("ExchangeUnit")
		End Set
	End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "", 40, "Minste valør")>
    Public Property SmallestDenomination() As Decimal
        Get
            Return mSmallestDenomination
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mSmallestDenomination, value) Then OnPropertyChange("SmallestDenomination")
        End Set
    End Property
	<ALTALIOAttribute(PropertyType.SingleValue, "", 60, "Konto")>
	Public Property Account() As Integer
		Get
			Return mAccount
		End Get
		Set(ByVal value As Integer)
			If ChangeProperty(mAccount, value) Then OnPropertyChange("Account")
		End Set
	End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "", 100, "IBAN")>
    Public Property IBAN() As String
        Get
            Return mIBAN
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mIBAN, value) Then OnPropertyChange("IBAN")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "", 100, "BIC")>
    Public Property BIC() As String
        Get
            Return mBIC
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mBIC, value) Then OnPropertyChange("BIC")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "", 100, "Valutakode i regnskap")>
    Public Property AccountingCurrencyCode() As String
        Get
            Return mAccountingCurrencyCode
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mAccountingCurrencyCode, value) Then OnPropertyChange("AccountingCurrencyCode")
        End Set
    End Property

    ''' <summary>
    ''' Sets all properties to their default values.
    ''' </summary>
    Protected Overrides Sub ClearMe()
		mName = String.Empty
        mISO = String.Empty
        mExchangeRate = 0
        ' ExchangeUnit defaults to 1 and SmallestDenomination to 0.05. InitMe sets the same
        ' defaults, so keep the two in step.
        mExchangeUnit = 1
        mSmallestDenomination = 0.05D
        mAccount = 0
        mIBAN = String.Empty
        mBIC = String.Empty
        mAccountingCurrencyCode = String.Empty
	End Sub

	''' <summary>
	''' Deletes the currency from the database.
	''' </summary>
	Protected Overrides Sub DeleteMe()
		If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("CurrencyID", mID)
        SqlCmd.CommandText = "delete from Currencies where CurrencyID=@CurrencyID"
		Try
			SqlCmd.ExecuteNonQuery()
        Catch SqlEX As SqlClient.SqlException
            ' The message names the currency by Name rather than by ID.
            If SqlEX.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, Database.GetTableNameFromError(SqlEX.Message)))
            Else
                Throw
            End If
		Finally
			SqlCon.Close()
		End Try
    End Sub

	''' <summary>
	''' Loads data from the db into this instance.
	''' </summary>
	''' <param name="sqlReader">Reader to be used in the fetch. It it is nothing as is 
	''' usually the case this method will first read the data, create a reader and 
	''' then fetch it.</param>
	''' <param name="Filter">A where clause which extracts the information to be 
	''' fetched.</param>
	''' <param name="CloseReader">The 'owner' of the reader should be the one that 
	''' closes the reader.</param>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select CurrencyID, Name, ISO, ExchangeRate, ExchangeUnit, SmallestDenomination, Account, IBAN, BIC, AccountingCurrencyCode from Currencies"

            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' Closing the reader also closes SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' Clarify the id change
            Dim pID As Integer = mID

            ' The previous ID is kept in pID so that a changed ID can be reported after loading.
            mID = SqlReader.GetInt32(0)
            ' GetString, GetInt32 and GetDecimal throw on NULL, so Name, ISO, ExchangeRate,
            ' ExchangeUnit, SmallestDenomination and Account must never be NULL in the table.
            mName = SqlReader.GetString(1)
            mISO = SqlReader.GetString(2)
            mExchangeRate = SqlReader.GetDecimal(3)
            mExchangeUnit = SqlReader.GetInt32(4)
            mSmallestDenomination = SqlReader.GetDecimal(5)
            mAccount = SqlReader.GetInt32(6)
            ' These three columns may be NULL and are read as empty strings.
            mIBAN = CStr(IsNull(SqlReader(7), String.Empty))
            mBIC = CStr(IsNull(SqlReader(8), String.Empty))
            mAccountingCurrencyCode = CStr(IsNull(SqlReader(9), String.Empty))
            ' A reader owned by the caller is left open so it can read the next row.
            If CloseReader Then SqlReader.Close()

            SetObjectState(ObjectStateEnum.ExistingState)
            SetIsChanged(False)
            ' A currency loaded from the database is taken as valid without further checks.
            SetIsValid(True)

            ' IdChanged fires only when a different row was loaded, not on a reload of the same
            ' ID. SelviFenCurrency relies on this event to mark itself changed.
            If pID <> mID Then OnIdChanged()
            ' An empty property name tells listeners that every property may have changed.
            OnPropertyChange(String.Empty) ' notify all listeners all properties have been updated
            Return True
        Else
            ' The reader is closed when no row is found, whoever owns it.
            SqlReader.Close()
            Return False
        End If
    End Function
	
	''' <summary>
    ''' Every object has its own mSqlId. Hence it must be set explicitly by every class. 
    ''' </summary>
	Protected Overrides Sub InitMe()
		' Every class must set mSqlId itself. The other fields get the same defaults as ClearMe,
		' while ExchangeRate and Account keep the type default of 0.
		mSqlId = "CurrencyID"

		mName = String.Empty
        mISO = String.Empty
        mExchangeUnit = 1
        mSmallestDenomination = 0.05D
        mIBAN = String.Empty
        mBIC = String.Empty
        mAccountingCurrencyCode = String.Empty
    End Sub
	
	''' <summary>
	''' Created to save the Currency.
	''' </summary>
	Protected Overrides Sub SaveMe()
		If IsValid Then
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("ISO", mISO)
            SqlCmd.Parameters.AddWithValue("ExchangeRate", mExchangeRate)
            SqlCmd.Parameters.AddWithValue("ExchangeUnit", mExchangeUnit)
            SqlCmd.Parameters.AddWithValue("SmallestDenomination", mSmallestDenomination)
            SqlCmd.Parameters.AddWithValue("Account", mAccount)
            SqlCmd.Parameters.AddWithValue("IBAN", mIBAN)
            SqlCmd.Parameters.AddWithValue("BIC", mBIC)
            SqlCmd.Parameters.AddWithValue("AccountingCurrencyCode", mAccountingCurrencyCode)

            ' ID 0 means the currency is new. The OUTPUT clause returns the generated CurrencyID.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into Currencies (Name, ISO, ExchangeRate, ExchangeUnit, SmallestDenomination, Account, IBAN, BIC, AccountingCurrencyCode) output inserted.CurrencyID values (@Name, @ISO, @ExchangeRate, @ExchangeUnit, @SmallestDenomination, @Account, @IBAN, @BIC, @AccountingCurrencyCode)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar()))
                ' Listeners such as SelviFenCurrency see the new ID through this event.
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("CurrencyID", mID)
                SqlCmd.CommandText = "Update Currencies set Name=@Name, ISO=@ISO, ExchangeRate=@ExchangeRate, ExchangeUnit=@ExchangeUnit, SmallestDenomination=@SmallestDenomination, Account=@Account, IBAN=@IBAN, BIC=@BIC, AccountingCurrencyCode=@AccountingCurrencyCode where CurrencyID=@CurrencyID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Valutadefinisjonen er ikke gyldig")
        End If
    End Sub

	''' <summary>
	''' Only the name is returned, which is empty for a currency that has not been named.
	''' </summary>
	Public Overrides Function ToString() As String
		Return mName
	End Function

#End Region


End Class
