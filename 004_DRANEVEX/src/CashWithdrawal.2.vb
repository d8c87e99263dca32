' Keeps one cash withdrawal or deposit record in the CashWithdrawals table, loading, saving and
' deleting it through the PELLANOR.ObjectBase hooks FetchMe, SaveMe, DeleteMe, InitMe and ClearMe.
' A deposit is kept as a negative stored amount. While mDeposit is set, the Amount property flips
' the sign on the way in and out, so SetDeposit must be called before Amount is assigned.
' ValidateMe rebuilds mError and the valid flag after each relevant change, SaveMe refuses to
' write while the record is invalid, and the same text is exposed through IDataErrorInfo.Error.
' Employee and SelviFenGroup are built lazily from their stored IDs and report ID changes back
' through LinkedIdChanged.
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("CashWithdrawalDate,Employee.Name,Amount,Description", "CashWithdrawalDate")>
Public Class CashWithdrawal
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' ID read from the row; SelviFenGroup builds its object from it on first access.
    ''' </summary>
    Private mSelviFenGroupID As Integer
    Private mSelviFenGroup As SelviFenGroup
    ''' <summary>
    ''' Holds the stored sign, which is negative for a deposit entered through Amount. The value
    ''' SaveMe writes therefore differs in sign from what Amount returns.
    ''' </summary>
    Private mAmount As Decimal
    Private mDescription As String
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mInvoiceNo As Integer
    Private mCashWithdrawalDate As Date
    Private mError As String
    ''' <summary>
    ''' Chooses the sign convention used by Amount and ValidateMe. Only SetDeposit sets it and
    ''' ClearMe resets it; FetchMe does not read it from the row.
    ''' </summary>
    Private mDeposit As Boolean

#Region " Constructors "

    Public Sub New()

        MyBase.Init()

    End Sub

    ''' <summary>
    ''' Loads the row with that CashWithdrawalID and closes the reader. An ID of 0, or no matching
    ''' row, leaves a freshly initialised object instead.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)

        If ID = 0 OrElse Me.FetchMe(Nothing, "CashWithdrawalID=" & ID, True) = False Then
            MyBase.Init()
        End If

    End Sub

#End Region

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "n", 100, "Beløp")> _
    Public Property Amount() As Decimal
        Get
            ' Example: with mDeposit True and 200 entered, mAmount holds -200 and this returns
            ' 200.
            If mDeposit = True Then
                Return -mAmount
            Else
                Return mAmount
            End If
        End Get
        Set(ByVal Value As Decimal)
            ' ChangeProperty receives the sign-adjusted value, so the stored field matches the
            ' check in ValidateMe. Revalidation follows because the amount rule depends on this
            ' field.
            If Me.ChangeProperty(mAmount, If(mDeposit = True, -Value, Value)) = True Then
                Me.ValidateMe()
                Me.OnPropertyChange("Amount")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, , 100, "Beskrivelse")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
            If Me.ChangeProperty(mDescription, Value) = True Then
                Me.ValidateMe()
                Me.OnPropertyChange("Description")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Reference, , 100, "Medarbeider")> _
    Public ReadOnly Property Employee() As Employee
        Get
            ' Created once, on first read, from whatever mEmployeeID holds at that moment. Later
            ' fetches update its ID in place rather than replacing it, so the IdChanged handler
            ' stays attached.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, , 100, "Oppgjør nr")> _
    Public Property InvoiceNo() As Integer
        Get
            Return mInvoiceNo
        End Get
        Set(ByVal Value As Integer)
            ' There is no revalidation here because ValidateMe does not look at the invoice number
            ' or the date.
            If Me.ChangeProperty(Me.mInvoiceNo, Value) Then
                Me.OnPropertyChange("InvoiceNo")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "g", 100, "Dato")> _
    Public Property CashWithdrawalDate() As Date
        Get
            Return mCashWithdrawalDate
        End Get
        Set(ByVal Value As Date)
            If Me.ChangeProperty(Me.mCashWithdrawalDate, Value) Then
                Me.OnPropertyChange("CashWithdrawalDate")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Reference, , 110, "Dagsoppgjørsgruppe")> _
    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            ' Same lazy pattern as Employee: the object is built once from mSelviFenGroupID, and
            ' its ID changes are routed to LinkedIdChanged.
            If mSelviFenGroup Is Nothing Then
                mSelviFenGroup = New SelviFenGroup(mSelviFenGroupID)
                AddHandler mSelviFenGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property


    Protected Overrides Sub DeleteMe()
        If Me.SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("CashWithdrawalID", mID)

        cmd.CommandText = "delete from CashWithdrawals where CashWithdrawalID=@CashWithdrawalID"

        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' naming the amount and the table taken from the error message; any other SQL error is
            ' rethrown unchanged.
            Select Case ex.Number
                Case 547
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAmount, PELLANOR.Database.GetTableNameFromError(ex.Message)))
                Case Else
                    Throw
            End Select
        Finally
            ' Closes the connection whether the delete succeeded, was translated or was rethrown.
            SqlCon.Close()
        End Try
    End Sub


    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
            cmd.CommandText = "Select CashWithdrawalID, Amount, Description, EmployeeID, InvoiceNo, CashWithdrawalDate, SelviFenGroupID from CashWithdrawals"
            ' The filter is appended as a WHERE clause exactly as given. An empty filter selects
            ' the whole table, and only the first row is read.
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the connection to the reader, so closing the reader below also
            ' closes SqlCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' When the caller passes an open reader, this reads that reader's next row.
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mAmount = IsNull(SqlReader.Item(1), 0)
            mDescription = IsNull(SqlReader.Item(2), 0)
            mEmployeeID = IsNull(SqlReader.Item(3), 0)
            mInvoiceNo = IsNull(SqlReader.Item(4), 0)
            mCashWithdrawalDate = IsNull(SqlReader.Item(5), 0)
            mSelviFenGroupID = IsNull(SqlReader.Item(6), 0)
            ' With CloseReader False, the reader stays open for the caller's next row.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Linked objects that already exist are pointed at the new IDs. This happens before
            ' the state is reset below, so the object ends as persistent and unchanged whatever
            ' those ID changes trigger.
            If Not mEmployee Is Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            If Not mSelviFenGroup Is Nothing Then
                mSelviFenGroup.ID = mSelviFenGroupID
            End If
            ValidateMe()
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.PersistentObject)
            MyBase.SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        End If
        ' With no row, the reader is closed and False tells the constructor to initialise instead.
        SqlReader.Close()
        Return False
    End Function

    Protected Overrides Sub InitMe()

        mSqlId = "CashWithdrawalID"

        mDescription = String.Empty
        ' A new record starts dated now, with an empty description and no employee, so ValidateMe
        ' leaves it invalid until those are filled.
        mCashWithdrawalDate = Now

        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mAmount = 0
        mSelviFenGroupID = 0
        mDeposit = False
        mDescription = String.Empty
        mEmployeeID = 0
        If Not mEmployee Is Nothing Then
            ' Linked objects are cleared in place rather than dropped, so their IdChanged
            ' subscriptions survive.
            mEmployee.Clear()
        End If
        If Not mSelviFenGroup Is Nothing Then
            mSelviFenGroup.Clear()
        End If
        mInvoiceNo = 0
        mCashWithdrawalDate = Now
        ValidateMe()
    End Sub


    Protected Overrides Sub SaveMe()
        ' The thrown message carries mError, the same text ValidateMe last built.
        If Me.IsValid = False Then
            Throw New WarningException("Uttaket er ikke gyldig" & vbNewLine & mError)
        End If

        If Me.SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("Amount", mAmount)
        ' Only the first 50 characters of the description are written.
        cmd.Parameters.AddWithValue("Description", Left(mDescription, 50))
        cmd.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
        cmd.Parameters.AddWithValue("InvoiceNo", mInvoiceNo)
        cmd.Parameters.AddWithValue("CashWithdrawalDate", mCashWithdrawalDate)
        cmd.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))

        If mID = 0 Then

            cmd.CommandText = "Insert into CashWithdrawals (Amount, Description, EmployeeID, InvoiceNo, CashWithdrawalDate, SelviFenGroupID) output inserted.CashWithdrawalID Values (@Amount, @Description, @EmployeeID, @InvoiceNo, @CashWithdrawalDate, @SelviFenGroupID)"

            ' The insert's OUTPUT clause returns the new key as the scalar result. It becomes mID,
            ' so a later SaveMe takes the update branch.
            Me.ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
            OnIdChanged()
        Else

            cmd.Parameters.AddWithValue("CashWithdrawalID", mID)

            cmd.CommandText = "Update CashWithdrawals set Amount=@Amount, Description=@Description, EmployeeID=@EmployeeID, InvoiceNo=@InvoiceNo, CashWithdrawalDate=@CashWithdrawalDate, SelviFenGroupID=@SelviFenGroupID where CashWithdrawalID=@CashWithdrawalID"
            cmd.ExecuteNonQuery()
        End If

        SqlCon.Close()
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The positive-amount rule applies only to unsaved records (mID 0) and uses the same sign
        ' flip as Amount. For example, a deposit stored as -200 is checked as 200 and passes.
        If mID = 0 Then
            If Not If(mDeposit = True, -mAmount, mAmount) > 0 Then
                mError = "Du må angi et positivt beløp"
            End If
        End If

        If mDescription = String.Empty Then
            mError &= vbNewLine & "Du må skrive noe i beskrivelse"
        End If

        ' ISNullID receives both the linked object and the stored ID; a result of 0 counts as no
        ' employee chosen.
        If ISNullID(mEmployee, mEmployeeID) = 0 Then
            mError &= vbNewLine & "Medarbeider ikke valgt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If

    End Sub

    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' A changed linked ID makes this record dirty and unsaved again, and it can change the
        ' employee rule, hence the revalidation.
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.UnPersistentObject)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Only stores the flag: mAmount keeps its sign and nothing is revalidated. Example: setting
    ''' Amount to 200 and then calling SetDeposit(True) leaves mAmount at 200, Amount reads -200,
    ''' and a new record fails validation.
    ''' </summary>
    Public Sub SetDeposit(value As Boolean)
        mDeposit = value
    End Sub
    Public Function GetDeposit() As Boolean
        Return mDeposit
    End Function

#Region "Implements IDataErrorInfo"
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property


    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Every column gets an empty string, so only the whole-object Error text reports
            ' problems.
            Return String.Empty
        End Get
    End Property
#End Region
End Class
