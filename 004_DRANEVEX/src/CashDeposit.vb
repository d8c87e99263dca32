' Holds one cash deposit row from CashDeposits: an amount, an employee, a journal number, a date,
' a bank reference and a settlement group. Employee and group are kept as IDs and become objects
' only when their properties are first read. From then on, handlers on those objects mark the
' deposit changed whenever their IDs change, and FetchMe pushes freshly read IDs into them.
' ValidateMe requires a positive amount and an employee, and SaveMe inserts or updates only while
' the deposit is valid, closing the connection afterwards. Delete turns a constraint conflict into
' a warning.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.ComponentModel
<PELLANOR.ALTALIOClass("CashDepositDate,Employee.Name,Amount,SelviFenGroup", "CashDepositDate")>
Public Class CashDeposit
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' Calls FetchMe with no reader and CloseReader True; an ID of 0 or a missing row leaves a
        ' blank object from Init.
        If ID = 0 OrElse Not FetchMe(Nothing, "CashDepositID=" & ID, True) Then
            Init()
        End If
    End Sub
#End Region

#Region "Fields"
    Private mAmount As Decimal
    Private mEmployee As Employee
    ''' <summary>
    ''' Employee ID as loaded. Once the Employee property has created mEmployee, both the object and
    ''' this ID are passed to ISNullID and IsNullIDDB.
    ''' </summary>
    Private mEmployeeID As Integer
    Private mAccountingJournalNo As Integer
    Private mCashDepositDate As Date
    Private mBankReference As String
    Private mSelviFenGroup As SelviFenGroup
    ''' <summary>
    ''' Group ID as loaded, used the same way as mEmployeeID for the SelviFenGroup object.
    ''' </summary>
    Private mSelviFenGroupID As Integer

    Private mError As String
#End Region

#Region "Properties"
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Beløp")>
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal Value As Decimal)
            ' Amount is re-validated on change because ValidateMe requires it to be above zero.
            If Me.ChangeProperty(mAmount, Value) Then
                ValidateMe()
                OnPropertyChange("Amount")
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Obj, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee() As Employee
        Get
            ' On first read the Employee is built from mEmployeeID, and its IdChanged is hooked so
            ' that choosing another employee marks this deposit changed and re-validates it.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf EmployeeIdChanged
            End If
            Return mEmployee
        End Get
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "JournalNr")>
    Public Property AccountingJournalNo() As Integer
        Get
            Return mAccountingJournalNo
        End Get
        Set(ByVal Value As Integer)
            ' The journal number, date and bank reference are not validation rules, so their
            ' setters only notify.
            If Me.ChangeProperty(mAccountingJournalNo, Value) Then
                OnPropertyChange("AccountingJournalNo")
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Dato")>
    Public Property CashDepositDate() As Date
        Get
            Return mCashDepositDate
        End Get
        Set(ByVal Value As Date)
            If Me.ChangeProperty(mCashDepositDate, Value) Then
                OnPropertyChange("CashDepositDate")
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Referanse")>
    Public Property BankReference() As String
        Get
            Return mBankReference
        End Get
        Set(ByVal Value As String)
            If Me.ChangeProperty(mBankReference, Value) Then
                OnPropertyChange("BankReference")
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Obj, "", 110, "Dagsoppgjørsgruppe")>
    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            ' Same lazy creation as Employee, but LinkedIdChanged only marks the deposit changed
            ' and notifies, because the group is not validated.
            If mSelviFenGroup Is Nothing Then
                mSelviFenGroup = New SelviFenGroup(mSelviFenGroupID)
                AddHandler mSelviFenGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property
#End Region

#Region "Functions"
    Protected Overrides Sub DeleteMe()
        ' Uses the shared SqlCon, and the Finally closes it whether the delete succeeds or throws.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim lobjCommand As SqlCommand = SqlCon.CreateCommand
        lobjCommand.Parameters.AddWithValue("CashDepositID", mID)
        lobjCommand.CommandText = "delete from CashDeposits where CashDepositID=@CashDepositID"
        Try
            lobjCommand.ExecuteNonQuery()
        Catch ex As SqlException
            ' 547 (constraint conflict) becomes a warning naming the amount and the table from the
            ' error message; other SQL errors propagate.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAmount, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim lobjCommand As SqlCommand = SqlCon.CreateCommand

            lobjCommand.CommandText = "Select CashDepositID, Amount, EmployeeID, AccountingJournalNo, CashDepositDate, BankReference, SelviFenGroupID from CashDeposits"
            If Filter <> "" Then
                lobjCommand.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection means closing the reader, here or in the else branch, also closes
            ' SqlCon.
            SqlReader = lobjCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.Item(0)

            ' Null amount, IDs and journal number fall back to 0, and a null reference falls back
            ' to the converted 0.
            mAmount = CDec(IsNull(SqlReader.Item(1), 0))
            mEmployeeID = CInt(IsNull(SqlReader.Item(2), 0))
            mAccountingJournalNo = CInt(IsNull(SqlReader.Item(3), 0))
            mCashDepositDate = CDate(IsNull(SqlReader.Item(4), 0))
            mBankReference = CStr(IsNull(SqlReader.Item(5), 0))
            mSelviFenGroupID = CInt(IsNull(SqlReader.Item(6), 0))

            If CloseReader Then
                SqlReader.Close()
            End If

            ' Objects already created are re-pointed to the loaded IDs. If that raises their
            ' IdChanged handlers, the Fetched state and cleared changed flag set just below
            ' overwrite what the handlers set, which is why those calls come after.
            If mEmployee IsNot Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            If mSelviFenGroup IsNot Nothing Then
                mSelviFenGroup.ID = mSelviFenGroupID
            End If

            ValidateMe()
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Fetched)
            SetIsChanged(False)
            OnIdChanged()
            Me.OnPropertyChange(String.Empty)

            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overrides Sub InitMe()
        mSqlId = "CashDepositID"
        ' New deposits default to the current date and time.
        mCashDepositDate = Now
        mBankReference = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mAmount = 0
        mEmployeeID = 0
        mBankReference = String.Empty
        mSelviFenGroupID = 0

        ' Linked objects are cleared rather than dropped, so they stay referenced with their
        ' IdChanged handlers attached.
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.Clear()

        mCashDepositDate = Now
        mAccountingJournalNo = 0

        ValidateMe()
    End Sub
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim lobjCommand As SqlCommand = SqlCon.CreateCommand
            lobjCommand.Parameters.AddWithValue("Amount", mAmount)
            ' Both the possibly Nothing lazy object and the stored ID are passed to IsNullIDDB to
            ' produce the employee and group parameters.
            lobjCommand.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            lobjCommand.Parameters.AddWithValue("AccountingJournalNo", mAccountingJournalNo)
            lobjCommand.Parameters.AddWithValue("CashDepositDate", mCashDepositDate)
            lobjCommand.Parameters.AddWithValue("BankReference", mBankReference)
            lobjCommand.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))

            ' ID 0 means not yet stored; the new identity comes back through OUTPUT and is
            ' assigned before OnIdChanged is raised.
            If mID = 0 Then
                lobjCommand.CommandText = "Insert into CashDeposits (Amount, EmployeeID, AccountingJournalNo, CashDepositDate, BankReference, SelviFenGroupID) output inserted.CashDepositID Values (@Amount, @EmployeeID, @AccountingJournalNo, @CashDepositDate, @BankReference, @SelviFenGroupID)"
                ChangeProperty(mID, Convert.ToInt32(lobjCommand.ExecuteScalar))
                OnIdChanged()
            Else
                lobjCommand.Parameters.AddWithValue("CashDepositID", mID)
                lobjCommand.CommandText = "Update CashDeposits set Amount=@Amount, EmployeeID=@EmployeeID, AccountingJournalNo=@AccountingJournalNo, CashDepositDate=@CashDepositDate, BankReference=@BankReference, SelviFenGroupID=@SelviFenGroupID where CashDepositID=@CashDepositID"
                lobjCommand.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            ' The warning carries the current validation messages built by ValidateMe.
            Throw New ComponentModel.WarningException("Bank innskuddet er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds mError from empty on each call without raising an Error change. For example, an
    ''' amount of 0 with no employee gives both messages joined by a line break, and an amount of 50
    ''' with an employee gives an empty text and a valid flag of True.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If mAmount <= 0 Then
            mError = "Du må angi et positivt beløp"
        End If
        ' A result of 0 from ISNullID is treated as no employee chosen.
        If ISNullID(mEmployee, mEmployeeID) = 0 Then
            mError &= vbCrLf & "Medarbeider ikke valgt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    Protected Sub EmployeeIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' Marks the deposit changed and SavedNotFetched so it is saved again, and re-validates
        ' because the employee rule depends on this ID.
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.SavedNotFetched)
        ValidateMe()
    End Sub
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column messages are given; all of them come through Error.
            Return String.Empty
        End Get
    End Property
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' The same marking as EmployeeIdChanged, without validation; the empty property name tells
        ' listeners that any property may have changed.
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.SavedNotFetched)
        Me.OnPropertyChange(String.Empty)
    End Sub
#End Region

End Class
