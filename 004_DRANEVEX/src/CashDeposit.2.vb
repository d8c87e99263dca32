' Maps one row of the CashDeposits table, recording an amount deposited by an employee with a
' journal number, date, bank reference and a linked group, onto an editable, validated object. The
' linked Employee and SelviFenGroup objects are created lazily from the stored IDs on first
' access. They are then watched through their IdChanged events, so picking a different employee or
' group marks the deposit as modified. SaveMe and ValidateMe read each link through helpers that
' take both the object and the stored ID, so a deposit whose links were never touched still uses
' the IDs loaded by FetchMe. Saving is refused with the collected error text while ValidateMe
' reports the deposit invalid.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("CashDepositDate,Employee.Name,Amount,SelviFenGroup", "CashDepositDate")>
Public Class CashDeposit
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region " Variables "

    Private mAmount As Decimal
    ''' <summary>
    ''' mEmployee and mSelviFenGroup stay Nothing until their properties are read; until then,
    ''' mEmployeeID and mSelviFenGroupID carry the links.
    ''' </summary>
    Private mEmployee As Employee
    Private mEmployeeID As Int32
    Private mAccountingJournalNo As Int32
    Private mCashDepositDate As DateTime
    Private mBankReference As String
    Private mSelviFenGroup As SelviFenGroup
    Private mSelviFenGroupID As Int32
    Private mError As String

#End Region

#Region " New, Fetch, Delete, Save,... "

    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Int32)
        MyBase.new()
        ' Calls FetchMe directly with no reader and CloseReader True, so the query runs, the
        ' reader closes after the one row, and ID 0 or a missing row falls back to Init.
        If ID = 0 OrElse Not FetchMe(Nothing, "CashDepositID=" & ID, True) Then
            Init()
        End If
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        ' The connection opened above is closed in Finally, on success and on every error path
        ' alike.
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("CashDepositID", mID)
        cmd.CommandText = "delete from CashDeposits where CashDepositID=@CashDepositID"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' For a constraint violation (SQL error 547), the warning identifies the deposit
                ' by its amount together with the referencing table taken from the error message.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAmount, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select CashDepositID, Amount, EmployeeID, AccountingJournalNo, CashDepositDate, BankReference, " & _
                "SelviFenGroupID " & _
                "from CashDeposits"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mAmount = IsNull(SqlReader.Item(1), 0)
            mEmployeeID = IsNull(SqlReader.Item(2), 0)
            mAccountingJournalNo = IsNull(SqlReader.Item(3), 0)
            mCashDepositDate = IsNull(SqlReader.Item(4), 0)
            mBankReference = IsNull(SqlReader.Item(5), 0)
            mSelviFenGroupID = IsNull(SqlReader.Item(6), 0)

            If CloseReader Then
                SqlReader.Close()
            End If

            ' Linked objects that were already created are pointed at the loaded IDs, so the
            ' Employee and SelviFenGroup properties follow the fetched row.
            If Not mEmployee Is Nothing Then mEmployee.ID = mEmployeeID
            If Not mSelviFenGroup Is Nothing Then mSelviFenGroup.ID = mSelviFenGroupID


            ValidateMe()
            ' Resetting state and the changed flag after the linked IDs are updated overwrites any
            ' Modified marking that their IdChanged handlers may have set during the load.
            SetObjectState(ObjectStateEnum.Initial)
            SetIsChanged(False)

            OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "CashDepositID"
        ' A new deposit defaults to the current time and starts invalid, because the amount is 0
        ' and no employee is chosen.
        mCashDepositDate = Now
        mBankReference = String.Empty

        ValidateMe()

    End Sub

    Protected Overrides Sub ClearMe()
        mAmount = Nothing
        mEmployeeID = 0
        mBankReference = String.Empty
        mSelviFenGroupID = 0

        ' Existing linked objects are cleared in place rather than replaced, so their IdChanged
        ' subscriptions stay attached.
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        If Not mSelviFenGroup Is Nothing Then mSelviFenGroup.Clear()

        mCashDepositDate = Now
        mAccountingJournalNo = Nothing

        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Amount", mAmount)
            ' Each link is written through IsNullIdDB with both the object and the stored ID, so a
            ' deposit whose linked objects were never created still saves the loaded IDs.
            cmd.Parameters.AddWithValue("EmployeeID", IsNullIdDB(mEmployee, mEmployeeID))
            cmd.Parameters.AddWithValue("AccountingJournalNo", mAccountingJournalNo)
            cmd.Parameters.AddWithValue("CashDepositDate", mCashDepositDate)
            cmd.Parameters.AddWithValue("BankReference", mBankReference)
            cmd.Parameters.AddWithValue("SelviFenGroupID", IsNullIdDB(mSelviFenGroup, mSelviFenGroupID))
            If mID = 0 Then
                cmd.CommandText = "Insert into CashDeposits " & _
                    "(Amount, EmployeeID, AccountingJournalNo, CashDepositDate, BankReference, SelviFenGroupID) " & _
                    "output inserted.CashDepositID " & _
                    "Values " & _
                    "(@Amount, @EmployeeID, @AccountingJournalNo, @CashDepositDate, @BankReference, @SelviFenGroupID)"
                ' OUTPUT inserted.CashDepositID returns the new key; storing it in mID switches
                ' later saves to the update branch.
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar()))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("CashDepositID", mID)
                cmd.CommandText = "Update CashDeposits " & _
                    "set Amount=@Amount, EmployeeID=@EmployeeID, AccountingJournalNo=@AccountingJournalNo, " & _
                    "CashDepositDate=@CashDepositDate, BankReference=@BankReference, SelviFenGroupID=@SelviFenGroupID " & _
                    "where CashDepositID=@CashDepositID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()

        Else
            ' mError lists every failed rule on its own line, so the warning shows the user each
            ' reason.
            Throw New WarningException("Bank innskuddet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

#End Region

#Region " Properties "

    <ALTALIOAttribute(PropertyType.Str, "", 100, "Beløp")>
    Public Property Amount As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mAmount, value) Then
                ValidateMe()
                OnPropertyChange("Amount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Class, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' Created once, on first read, from the stored ID; the IdChanged handler is attached
            ' only at that point, so changing the employee marks the deposit modified and
            ' revalidates.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf EmployeeIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Str, "", 100, "JournalNr")>
    Public Property AccountingJournalNo As Int32
        Get
            Return mAccountingJournalNo
        End Get
        Set(ByVal value As Int32)
            If ChangeProperty(mAccountingJournalNo, value) Then
                OnPropertyChange("AccountingJournalNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Str, "", 100, "Dato")>
    Public Property CashDepositDate As DateTime
        Get
            Return mCashDepositDate
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mCashDepositDate, value) Then
                OnPropertyChange("CashDepositDate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Str, "", 100, "Referanse")>
    Public Property BankReference As String
        Get
            Return mBankReference
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mBankReference, value) Then
                OnPropertyChange("BankReference")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Class, "", 110, "Dagsoppgjørsgruppe")>
    Public ReadOnly Property SelviFenGroup As SelviFenGroup
        Get
            If mSelviFenGroup Is Nothing Then
                mSelviFenGroup = New SelviFenGroup(mSelviFenGroupID)
                ' Group changes use LinkedIdChanged, which refreshes bindings but does not
                ' revalidate, because no rule depends on the group.
                AddHandler mSelviFenGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property

#End Region

#Region " Input validation "

    Protected Sub ValidateMe()

        ' mError is rebuilt from scratch on each call: amount 0 with no employee yields both
        ' messages on separate lines, while amount 50 with employee ID 3 leaves it empty and
        ' valid.
        mError = String.Empty
        If mAmount <= 0 Then
            mError = "Du må angi et positivt beløp"
        End If

        ' The employee counts as missing when the helper resolves the object, or else the stored
        ' ID, to 0.
        If ISNullID(mEmployee, mEmployeeID) = 0 Then
            mError &= vbNewLine & "Medarbeider ikke valgt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get

            ' Per-column messages are not used; all faults are reported through Error.
            Return String.Empty
        End Get
    End Property

#End Region

#Region " Event handlers "

    Protected Sub EmployeeIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ' An employee change must revalidate, because having an employee is a validity rule.
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.Modified)
        ValidateMe()
    End Sub

    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.Modified)
        ' An empty property name tells bound views to refresh every property.
        OnPropertyChange(String.Empty)
    End Sub

#End Region

End Class
