' Holds one currency line of a day's cash settlement: the expected local amount, the expected
' amount in the foreign currency and the counted foreign amount, with the counted local value and
' both deviations derived from them. The object loads, saves and deletes its own row in
' SelviFenCurrencies through the base class's shared SqlCon, and the base class calls the
' overridden ClearMe, DeleteMe, FetchMe, InitMe and SaveMe hooks. A parent settlement reads its
' lines by calling fill repeatedly on one open reader. The Currency object is created lazily, and
' an IdChanged handler marks this line as changed when a different currency is picked.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("Currency,Amount,CurrencyAmount," &
                   "CountedCurrency,CountedAmount," &
                   "Difference,CurrencyDifference")>
Public Class SelviFenCurrency
    Inherits ObjectBase
    Implements IChild

#Region "Data members"
    ''' <summary>
    ''' The parent object when the line was built from one; otherwise mParentID from the database
    ''' row links the line to its settlement.
    ''' </summary>
    Private mParent As SelviFen
    Private mParentID As Integer
    Private mCurrencyID As Integer
    ''' <summary>
    ''' Created on first read of Currency from mCurrencyID; it stays Nothing until then, so code
    ''' that uses it must check for Nothing.
    ''' </summary>
    Private mCurrency As Currency
    Private mAmount As Decimal
    Private mCurrencyAmount As Decimal
    Private mCountedCurrency As Decimal
    ''' <summary>
    ''' Filled by ValidateMe and added to the warning text SaveMe raises when the line is not valid.
    ''' </summary>
    Private mError As String
#End Region

#Region "Public interface"
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Parent must be a SelviFen, or CType throws InvalidCastException; it is kept so SaveMe and
    ''' ValidateMe can link the line before the parent has an ID of its own.
    ''' </summary>
    Public Sub New(Parent As ObjectBase)
        mParent = CType(Parent, SelviFen)
        MyBase.Init()
    End Sub

    <ALTALIOAttribute(PropertyType.ValueObject, "", 100, "Valuta")>
    Public ReadOnly Property Currency As Currency
        Get
            ' The handler is attached only once, when the object is created, so later ID changes
            ' on the same Currency instance keep reaching CurrencyChanged.
            If mCurrency Is Nothing Then
                mCurrency = New Currency(mCurrencyID)
                AddHandler mCurrency.IdChanged, AddressOf CurrencyChanged
            End If
            Return mCurrency
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "", 70, "Beløp")>
    Public Property Amount As Decimal
        Get
            Return mAmount
        End Get
        Set(value As Decimal)
            ' OnPropertyChange is raised only when ChangeProperty reports that the stored value
            ' actually changed.
            If MyBase.ChangeProperty(mAmount, value) Then
                OnPropertyChange("Amount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Valutabeløp")>
    Public Property CurrencyAmount As Decimal
        Get
            Return mCurrencyAmount
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(mCurrencyAmount, value) Then
                OnPropertyChange("CurrencyAmount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Opptalt valuta")>
    Public Property CountedCurrency As Decimal
        Get
            Return mCountedCurrency
        End Get
        Set(value As Decimal)
            If MyBase.ChangeProperty(mCountedCurrency, value) Then
                OnPropertyChange("CountedCurrency")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Opptalt beløp")>
    Public ReadOnly Property CountedAmount As Decimal
        Get
            ' The product is nonzero only when both factors are, so this guards the division and
            ' also returns 0 when nothing has been counted. For example, Amount 1000,
            ' CurrencyAmount 100 and CountedCurrency 95 give the rate 1000 / 100 = 10, so 10 * 95
            ' = 950.
            If CurrencyAmount * CountedCurrency <> 0 Then
                Return (Amount / CurrencyAmount) * CountedCurrency
            Else
                Return 0
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Avvik")>
    Public ReadOnly Property Difference As Decimal
        Get
            ' Negative when less was counted than expected; with the numbers above, 950 - 1000 =
            ' -50.
            Return CountedAmount - Amount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "n", 70, "Valutaavvik")>
    Public ReadOnly Property CurrencyDifference As Decimal
        Get
            ' The same deviation in foreign units: 95 - 100 = -5.
            Return CountedCurrency - CurrencyAmount
        End Get
    End Property

    Protected Overrides Sub ClearMe()

        ' Assigning Nothing to these value-type fields sets them to 0.
        mAmount = Nothing
        mCurrencyAmount = Nothing
        mCountedCurrency = Nothing
        mCurrencyID = Nothing
        ' The Currency instance is cleared rather than replaced, so its IdChanged handler stays
        ' attached.
        If mCurrency IsNot Nothing Then
            mCurrency.Clear()
        End If
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        Cmd.Parameters.AddWithValue("SelviFenCurrencyID", mID)
        Cmd.CommandText = "Delete from SelviFenCurrencies where SelviFenCurrencyID=@SelviFenCurrencyID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error, raised here when other rows still
            ' reference this line; it becomes a WarningException naming the table, and every other
            ' SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, ID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean

        ' A reader is opened only when the caller passes none; fill passes the same reader in
        ' again on each call, so each call consumes the next row.
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            Cmd.CommandText = "Select SelviFenCurrencyID, " &
                              "SelviFenID, " &
                              "CurrencyID, " &
                              "Amount, " &
                              "CurrencyAmount, " &
                              "CountedCurrency" &
                              " from SelviFenCurrencies"
            ' Filter is raw SQL appended after "where"; an empty filter selects every row in the
            ' table.
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon, so no separate Close is
            ' needed on the read path.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            mID = SqlReader(0)
            ' Column positions follow the select list above; each nullable column is passed
            ' through IsNull with 0 as the fallback.
            mParentID = IsNull(SqlReader(1), 0)
            mCurrencyID = IsNull(SqlReader(2), 0)
            mAmount = IsNull(SqlReader(3), 0)
            mCurrencyAmount = IsNull(SqlReader(4), 0)
            mCountedCurrency = IsNull(SqlReader(5), 0)
            ' fill passes False so the reader stays open for the following rows, while a
            ' single-row fetch can close it at once.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Keeps an already created Currency object pointing at the loaded currency ID.
            If mCurrency IsNot Nothing Then
                mCurrency.ID = mCurrencyID

            End If
            ' The state and changed flag are reset after the currency update, so these two calls
            ' decide the line's final state as unchanged after a load.
            SetObjectState(IObjectBase.ObjectStateEnum.ExistingNotChangedObject)
            SetIsChanged(False)
            OnPropertyChange(String.Empty)
            Return True
        End If
        ' No row left: the reader, and with it the connection, is closed and False tells the
        ' caller to stop.
        SqlReader.Close()
        Return False
    End Function

    Protected Overrides Sub InitMe()
        ' Names the key column for the base class.
        mSqlId = "SelviFenCurrencyID"
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            ' Parameters are added before choosing insert or update so both statements share them;
            ' only the update needs the extra key parameter.
            Cmd.Parameters.AddWithValue("SelviFenID", IsNullIDDB(mParent, mParentID))
            Cmd.Parameters.AddWithValue("CurrencyID", IsNullIDDB(mCurrency, mCurrencyID))
            Cmd.Parameters.AddWithValue("Amount", mAmount)
            Cmd.Parameters.AddWithValue("CurrencyAmount", mCurrencyAmount)
            Cmd.Parameters.AddWithValue("CountedCurrency", mCountedCurrency)
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' An ID of 0 means the line has never been stored.
            If mID = 0 Then
                ' The output clause returns the new identity value in the same round trip, read
                ' through ExecuteScalar.
                Cmd.CommandText = "Insert into SelviFenCurrencies " &
                                  "(SelviFenID, CurrencyID, " &
                                  "Amount, CurrencyAmount, " &
                                  "CountedCurrency) " &
                                  "output inserted.SelviFenCurrencyID " &
                                  "values (@SelviFenID, " &
                                  "@CurrencyID, @Amount, " &
                                  "@CurrencyAmount, @CountedCurrency)"
                ' The new key is stored through ChangeProperty, and OnIdChanged then tells
                ' listeners about it.
                MyBase.ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar()))
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("SelviFenCurrencyID", mID)
                Cmd.CommandText = "Update SelviFenCurrencies " &
                                  "set SelviFenID=@SelviFenID, " &
                                  "CurrencyID=@CurrencyID, " &
                                  "Amount=@Amount, " &
                                  "CurrencyAmount=@CurrencyAmount, " &
                                  "CountedCurrency=@CountedCurrency " &
                                  "where SelviFenCurrencyID=@SelviFenCurrencyID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Valutalinjen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Reads the next row belonging to Parent from Reader, opening the query on the first call;
    ''' returns False once the rows run out. A missing parent throws before any SQL runs.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.Fill
        If Parent Is Nothing Then
            Throw New Exception("Oppgjør ikke angitt")
        End If
        Return FetchMe(Reader, "SelviFenID=" & Parent.ID, False)
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised when the Currency object gets a new ID; the line is marked as an existing, changed
    ''' object so a later save writes it.
    ''' </summary>
    Protected Sub CurrencyChanged(sender As Object, e As IdChangedEventArgs)
        SetObjectState(IObjectBase.ObjectStateEnum.ChangedObject Or IObjectBase.ObjectStateEnum.ExistingObject)
        SetIsChanged(True)
    End Sub
#End Region

#Region "Validation"
    Protected Sub ValidateMe()
        mError = String.Empty
        ' The line is valid only when it can be linked to a settlement, either through the parent
        ' object or a stored parent ID; no amount is checked.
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
