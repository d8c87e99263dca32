' Stores one currency line that belongs to a SelviFen parent in the SelviFenCurrencies table. Each
' line holds an amount, the currency amount it can be exchanged for and the currency actually
' counted, and derives the counted amount and the two differences from these. A row is loaded
' either by FetchMe directly or through fill, which can share a reader with the parent. SaveMe
' inserts or updates the row, but only after ValidateMe has set the valid flag. The Currency
' object is created lazily, and its IdChanged event marks this line as changed.
Imports System.ComponentModel
Imports PELLANOR
Imports PELLANOR.IObjectBase
<ALTALIOClass("Currency,Amount,CurrencyAmount,CountedCurrency,CountedAmount,Difference,CurrencyDifference")> _
Public Class SelviFenCurrency
	Inherits ObjectBase
	Implements IChild

#Region "Properties"

	''' <summary>
	''' The parent can be known as an object or only by its stored ID. ValidateMe accepts either
	''' one, and SaveMe passes both to IsNullIDDB.
	''' </summary>
	Private mParent As SelviFen
    Private mParentID As Integer

	''' <summary>
	''' The key read from the database; the Currency getter builds mCurrency from it on first
	''' access.
	''' </summary>
	Private mCurrencyID As Integer
	Private mCurrency As Currency

    ' The following properties are
    ' for simplicity only denominated
    ' in NOK.

    ' The substance of the matter:
	Private mAmount As Decimal

    ' How much these can be exchanged
    ' for. Can be input in NOK.
	Private mCurrencyAmount As Decimal

    ' How much did we count? Note 
    ' that this could be in NOK or in
    ' the foreign currency.
	Private mCountedCurrency As Decimal

	''' <summary>
	''' Built by ValidateMe and appended to the exception text in SaveMe.
	''' </summary>
	Private mError As String
#End Region

#Region "Constructors"
	Sub New()
		MyBase.Init()
	End Sub

	''' <summary>
	''' Parent must be a SelviFen. The implicit conversion in the next line fails at run time for
	''' any other ObjectBase.
	''' </summary>
	Sub New(ByVal Parent As ObjectBase)
		' Neither InitMe nor ClearMe touches mParent, so the parent set here is kept through Init.
		mParent = Parent
		MyBase.Init()

	End Sub
#End Region

#Region "Standard Template Stuff"

    <ALTALIOAttribute(PropertyType.ObjectValue, "", 100, "Valuta")>
    Public ReadOnly Property Currency As Currency
        Get
            If mCurrency Is Nothing Then
                ' With mCurrencyID 0 the Currency constructor skips the fetch and returns an
                ' empty, initialised currency.
                mCurrency = New Currency(mCurrencyID)

                ' Currency raises IdChanged when it loads a different row or inserts itself, so a
                ' swapped currency marks this line as needing a save.
                AddHandler mCurrency.IdChanged, AddressOf CurrencyChanged
            End If

            Return mCurrency
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "", 70, "Beløp")>
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mAmount, value) Then OnPropertyChange("Amount")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "n", 70, "Valutabeløp")>
    Public Property CurrencyAmount() As Decimal
        Get
            Return mCurrencyAmount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mCurrencyAmount, value) Then OnPropertyChange("CurrencyAmount")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "n", 70, "Opptalt valuta")>
    Public Property CountedCurrency() As Decimal
        Get
            Return mCountedCurrency
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mCountedCurrency, value) Then OnPropertyChange("CountedCurrency")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "n", 70, "Opptalt beløp")>
    Public ReadOnly Property CountedAmount() As Decimal
        Get
            ' The product is non-zero only when both factors are non-zero, which prevents division
            ' by zero. Example: Amount 1000, CurrencyAmount 100, CountedCurrency 95 gives 1000 /
            ' 100 * 95 = 950.
            If CurrencyAmount * CountedCurrency <> 0 Then
                Return Amount / CurrencyAmount * CountedCurrency
            Else
                Return 0
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "n", 70, "Avvik")>
    Public ReadOnly Property Difference() As Decimal
        Get
            ' With the example above the result is 950 - 1000 = -50, so a negative value means
            ' less was counted than expected.
            Return CountedAmount - Amount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SingleValue, "n", 70, "Valutaavvik")>
    Public ReadOnly Property CurrencyDifference() As Decimal
        Get
            ' With the same numbers the result is 95 - 100 = -5, in currency units.
            Return CountedCurrency - CurrencyAmount
        End Get
    End Property

    Protected Overrides Sub ClearMe()
        mAmount = 0
        mCurrencyAmount = 0
        mCountedCurrency = 0

        mCurrencyID = 0
        ' The existing Currency is cleared in place rather than dropped, so its IdChanged handler
        ' stays attached.
        If mCurrency IsNot Nothing Then mCurrency.Clear()
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("SelviFenCurrencyID", mID)
        SqlCmd.CommandText = "Delete from SelviFenCurrencies where SelviFenCurrencyID=@SelviFenCurrencyID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch SqlEX As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict; it is turned into a warning that
            ' names the table still referencing this row.
            If SqlEX.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, ID, Database.GetTableNameFromError(SqlEX.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select SelviFenCurrencyID, SelviFenID, CurrencyID, Amount, CurrencyAmount, CountedCurrency from SelviFenCurrencies"

            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' Null database columns become 0 through IsNull, so the decimal fields never hold a
            ' missing value.
            mID = CInt(SqlReader(0))
            mParentID = CInt(IsNull(SqlReader(1), 0))

            mCurrencyID = CInt(IsNull(SqlReader(2), 0))

            mAmount = CDec(IsNull(SqlReader(3), 0))

            mCurrencyAmount = CDec(IsNull(SqlReader(4), 0))

            mCountedCurrency = CDec(IsNull(SqlReader(5), 0))
            ' fill passes False here, so a reader owned by the caller stays open for the next
            ' rows.
            If CloseReader Then SqlReader.Close()

            ' An already created Currency is given the new ID instead of being replaced, which
            ' keeps the event handler in place.
            If mCurrency IsNot Nothing Then mCurrency.ID = mCurrencyID

            SetObjectState(ObjectStateEnum.ExistingState)
            SetIsChanged(False)
            OnPropertyChange(String.Empty) ' notify all listeners all properties have been updated
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "SelviFenCurrencyID"
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("SelviFenID", IsNullIDDB(mParent, mParentID))
            SqlCmd.Parameters.AddWithValue("CurrencyID", IsNullIDDB(mCurrency, mCurrencyID))
            SqlCmd.Parameters.AddWithValue("Amount", mAmount)
            SqlCmd.Parameters.AddWithValue("CurrencyAmount", mCurrencyAmount)
            SqlCmd.Parameters.AddWithValue("CountedCurrency", mCountedCurrency)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' An ID of 0 marks a row not yet stored; the OUTPUT clause returns the new key through
            ' ExecuteScalar.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into SelviFenCurrencies (SelviFenID, CurrencyID, Amount, CurrencyAmount, CountedCurrency) output inserted.SelviFenCurrencyID values (@SelviFenID, @CurrencyID, @Amount, @CurrencyAmount, @CountedCurrency)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar()))
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("SelviFenCurrencyID", mID)
                SqlCmd.CommandText = "Update SelviFenCurrencies set SelviFenID=@SelviFenID, CurrencyID=@CurrencyID, Amount=@Amount, CurrencyAmount=@CurrencyAmount, CountedCurrency=@CountedCurrency where SelviFenCurrencyID=@SelviFenCurrencyID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' mError holds the messages from the most recent ValidateMe run.
            Throw New WarningException("Valutalinjen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Reader is passed ByRef, so a reader that FetchMe creates on the first call is handed back
    ''' and each later call reads the next matching row.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill
        If Parent Is Nothing Then Throw New Exception("Oppgjør ikke angitt")
        Dim Filter As String = "SelviFenID=" & Parent.ID

        Return FetchMe(Reader, Filter, False)
    End Function

    ''' <summary>
    ''' Marks this line as updated and changed so that the next save writes the new CurrencyID.
    ''' </summary>
    Protected Sub CurrencyChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ' This kind of a hack-isch, but will do for now
        SetObjectState(ObjectStateEnum.UpdatedState)
        SetIsChanged(True)
    End Sub
#End Region

#Region "Control"
	''' <summary>
	''' Validate the object.
	''' </summary>
	Protected Sub ValidateMe()
		' mError is reset on each run; the only rule checked is that a parent object or a stored
		' parent ID is present.
		mError = String.Empty

		If mParent Is Nothing AndAlso mParentID = 0 Then
			mError &= "Må tilhøre et oppgjør"
		End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#End Region
End Class
