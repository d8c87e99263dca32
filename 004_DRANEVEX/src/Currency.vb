' Maps one row of the Currencies table to an editable object whose load, save, delete and reset
' steps are hooks called through ObjectBase. The constructors either load a row by key or fall
' back to Init, and every property setter goes through ChangeProperty before raising a change
' notification. mID links the object to its row: zero means not yet stored, which decides between
' insert and update on save. The shared SqlCon is opened only when found closed and is closed
' again after each database step. A delete blocked by a referencing row becomes a WarningException
' naming this currency and the table that still uses it.
Option Strict On
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel
<ALTALIOClass("Name,ISO,ExchangeRate", "Name")> _
Public Class Currency
    Inherits ObjectBase

    ''' <summary>
    ''' Starts an unsaved currency with mID left at zero, so a later save inserts it.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' OrElse skips the query for ID 0; an ID with no matching row also ends in Init rather than
    ''' leaving half-read values.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not _
        FetchMe(Nothing, "CurrencyID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Sets the name straight into the field after Init, so no change notification is raised for
    ''' it.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Init()
        mName = Name
    End Sub

    Private mAccountingCurrencyCode As String
    Private mIBAN As String
    Private mBIC As String
    Private mName As String
    <ALTALIO(PropertyType.Normal, "", 100, "Valuta")> _
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal value As String)
            ' The notification fires only when ChangeProperty reports a new value, so writing the
            ' same value again stays silent; the other setters follow the same pattern.
            If ChangeProperty(mName, value) Then OnPropertyChange("Name")
        End Set
    End Property
    Private mISO As String
    <ALTALIO(PropertyType.Normal, "", 50, "ISO")> _
    Public Property ISO() As String
        Get
            ISO = mISO
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mISO, value) Then OnPropertyChange("ISO")
        End Set
    End Property
    Private mExchangeRate As Decimal
    <ALTALIO(PropertyType.Normal, "0.0000", 50, "Kurs")> _
    Public Property ExchangeRate() As Decimal
        Get
            ExchangeRate = mExchangeRate
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mExchangeRate, value) Then OnPropertyChange("ExchangeRate")
        End Set
    End Property
    Private mExchangeUnit As Integer
    <ALTALIO(PropertyType.Normal, "", 40, "Pr")> _
    Public Property ExchangeUnit() As Integer
        Get
            ExchangeUnit = mExchangeUnit
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mExchangeUnit, value) Then OnPropertyChange("ExchangeUnit")
        End Set
    End Property

    ''' <summary>
    ''' Decimal keeps values such as 0.05 exact, which a binary floating type could not.
    ''' </summary>
    Private mSmallestDenomination As Decimal
    <ALTALIO(PropertyType.Normal, "", 40, "Minste valør")> _
    Public Property SmallestDenomination() As Decimal
        Get
            Return mSmallestDenomination
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mSmallestDenomination, value) Then OnPropertyChange("SmallestDenomination")
        End Set
    End Property

    Private mAccount As Integer
    <ALTALIO(PropertyType.Normal, "", 60, "Konto")> _
    Public Property Account() As Integer
        Get
            Return mAccount
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mAccount, value) Then OnPropertyChange("Account")
        End Set
    End Property
    <ALTALIO(PropertyType.Normal, "", 100, "IBAN")> _
    Public Property IBAN() As String
        Get
            Return mIBAN
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mIBAN, value) Then OnPropertyChange("IBAN")
        End Set
    End Property
    <ALTALIO(PropertyType.Normal, "", 100, "BIC")> _
    Public Property BIC() As String
        Get
            Return mBIC
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mBIC, value) Then OnPropertyChange("BIC")
        End Set
    End Property
    <ALTALIO(PropertyType.Normal, "", 100, "Valutakode i regnskap")> _
    Public Property AccountingCurrencyCode() As String
        Get
            Return mAccountingCurrencyCode
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mAccountingCurrencyCode, value) Then OnPropertyChange("AccountingCurrencyCode")
        End Set
    End Property


    ''' <summary>
    ''' Unlike InitMe, this also zeroes ExchangeRate and Account but leaves mSqlId and mID
    ''' untouched, so a cleared object still points at its row.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mISO = String.Empty
        mExchangeRate = 0D
        mExchangeUnit = 1
        mSmallestDenomination = 0.05D
        mAccount = 0
        mIBAN = String.Empty
        mBIC = String.Empty
        mAccountingCurrencyCode = String.Empty
    End Sub

    ''' <summary>
    ''' Deletes by mID only, so any in-memory edits are irrelevant here.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("CurrencyID", mID)
        Cmd.CommandText = "delete from Currencies where CurrencyID=@CurrencyID"

        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' Name is read before the throw, so the message shows the in-memory name, which may be
            ' edited and unsaved.
            If ex.Number = 547 Then 'violation of foreign key constraint
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Runs on success and on both throw paths, so the shared connection never stays open
            ' after a delete.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With a reader already supplied, this reads the next row from it instead of querying, which
    ''' lets a caller walk many rows; otherwise it queries with the given filter.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select CurrencyID, Name, ISO, ExchangeRate, ExchangeUnit, SmallestDenomination, Account, IBAN, BIC, AccountingCurrencyCode from Currencies"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon, which is how the fetch
            ' path releases the connection.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' The first seven columns use typed getters, which need non-null values, while IBAN, BIC
        ' and the accounting code go through IsNull and fall back to empty strings.
        If SqlReader.Read Then
            ' Kept to notice whether this fetch moved the object to a different row.
            Dim OldID As Integer = mID
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            mISO = SqlReader.GetString(2)
            mExchangeRate = SqlReader.GetDecimal(3)
            mExchangeUnit = SqlReader.GetInt32(4)
            mSmallestDenomination = SqlReader.GetDecimal(5)
            mAccount = SqlReader.GetInt32(6)
            mIBAN = CStr(ObjectBase.IsNull(SqlReader(7), String.Empty))
            mBIC = CStr(ObjectBase.IsNull(SqlReader(8), String.Empty))
            mAccountingCurrencyCode = CStr(ObjectBase.IsNull(SqlReader(9), String.Empty))
            ' Callers reading many rows pass False so the reader stays open for the next call.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Marks the loaded data as stored, unchanged and valid, so the values just read do not
            ' count as edits.
            SetObjectState(IObjectBase.ObjectStateEnum.Existing)
            SetIsChanged(False)
            SetIsValid(True)
            If Not OldID = mID Then
                OnIdChanged()
            End If
            ' An empty property name is passed as one notification for all properties.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed when no row is left, even if CloseReader was False.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the key column name and the same defaults as ClearMe, e.g. ExchangeUnit 1 and
    ''' SmallestDenomination 0.05, while ExchangeRate and Account keep their type default of zero.
    ''' </summary>
    Protected Overrides Sub InitMe()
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
    ''' Parameters are added before the branch because both the insert and the update use the same
    ''' nine values.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.AddWithValue("ISO", mISO)
            Cmd.Parameters.AddWithValue("ExchangeRate", mExchangeRate)
            Cmd.Parameters.AddWithValue("ExchangeUnit", mExchangeUnit)

            Cmd.Parameters.AddWithValue("SmallestDenomination", mSmallestDenomination)
            Cmd.Parameters.AddWithValue("Account", mAccount)
            Cmd.Parameters.AddWithValue("IBAN", mIBAN)
            Cmd.Parameters.AddWithValue("BIC", mBIC)
            Cmd.Parameters.AddWithValue("AccountingCurrencyCode", mAccountingCurrencyCode)
            If mID = 0 Then
                Cmd.CommandText = "Insert into Currencies (Name, ISO, ExchangeRate, ExchangeUnit, SmallestDenomination, Account, IBAN, BIC, AccountingCurrencyCode) output inserted.CurrencyID values (@Name, @ISO, @ExchangeRate, @ExchangeUnit, @SmallestDenomination, @Account, @IBAN, @BIC, @AccountingCurrencyCode)"
                ' The OUTPUT clause returns the generated key, so ExecuteScalar gives the new
                ' CurrencyID, e.g. 7, and later saves of this object then take the update branch.
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnIdChanged()
            Else
                ' Only the update needs the key parameter, since the insert lets the database
                ' assign it.
                Cmd.Parameters.AddWithValue("CurrencyID", mID)

                Cmd.CommandText = "Update Currencies set Name=@Name, ISO=@ISO, ExchangeRate=@ExchangeRate, ExchangeUnit=@ExchangeUnit, SmallestDenomination=@SmallestDenomination, Account=@Account, IBAN=@IBAN, BIC=@BIC, AccountingCurrencyCode=@AccountingCurrencyCode where CurrencyID=@CurrencyID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' An invalid object is never written; callers get a WarningException instead.
            Throw New WarningException("Valutadefinisjonen er ikke gyldig")
        End If
    End Sub

    ''' <summary>
    ''' Returns the bare name, which is empty after Init or ClearMe.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
