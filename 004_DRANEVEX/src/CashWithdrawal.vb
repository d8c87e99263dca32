' Two stored business objects are built on the PELLANOR ObjectBase life cycle: CashWithdrawal records
' a cash withdrawal or deposit in CashWithdrawals, and SelviFenLine records one card terminal's
' amount for a settlement in SelviFenLines. Both follow the same path: the constructor calls
' Init or FetchMe, setters go through ChangeProperty and raise change events, SaveMe inserts when
' the ID is zero and otherwise updates, and DeleteMe turns constraint errors into warnings. Linked
' objects (Employee, SelviFenGroup, ITUCard) are created only on first access and kept in step
' with the stored IDs. CashWithdrawal re-runs ValidateMe after each relevant change and shows the
' result through IDataErrorInfo, while SelviFenLine can be filled row by row from its parent's
' open reader.
Imports PELLANOR
Imports System.ComponentModel
<ALTALIOClass("CashWithdrawalDate,Employee.Name,Amount,Description", "CashWithdrawalDate")>
Public Class CashWithdrawal
    Inherits ObjectBase
    Implements IDataErrorInfo


    Private mSelviFenGroupID As Integer
    Private mSelviFenGroup As SelviFenGroup
    ''' <summary>
    ''' For deposits this holds the negated figure, and that negated value is what gets saved, so a
    ''' 500 deposit is stored as -500.
    ''' </summary>
    Private mAmount As Decimal
    Private mDescription As String
    Private mEmployee As Employee

    Private mEmployeeID As Integer
    Private mInvoiceNo As Integer
    Private mCashWithdrawalDate As Date

    ''' <summary>
    ''' Messages are joined with vbNewLine and can start with one, for example when only the
    ''' description is missing on a saved record.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Not read from the database and reset by ClearMe, so a fetched deposit shows its stored
    ''' negative amount until SetDeposit(True) is called.
    ''' </summary>
    Private mDeposit As Boolean
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' With ID 0, or when no row matches, the object falls back to Init defaults. Otherwise FetchMe
    ''' has already loaded and marked it clean.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "CashWithdrawalID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub


    <ALTALIOAttribute(PropertyType.NormalText, "n", 100, "Beløp")>
    Public Property Amount() As Decimal
        Get
            ' The sign is flipped back for deposits so callers always see the amount as entered.
            If mDeposit Then
                Return -mAmount
            Else
                Return mAmount
            End If
        End Get
        Set(ByVal value As Decimal)
            ' The setter negates deposit amounts before storing them. Validation runs before the
            ' change event, so listeners see the updated IsValid.
            If ChangeProperty(mAmount, If(mDeposit, -value, value)) Then
                ValidateMe()
                OnPropertyChange("Amount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.NormalText, "", 100, "Beskrivelse")>
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                ValidateMe()
                OnPropertyChange("Description")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Child, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee() As Employee
        Get
            ' Created from the stored ID on first access. The IdChanged handler makes picking
            ' another employee mark this withdrawal dirty.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.NormalText, "", 100, "Oppgjør nr")>
    Public Property InvoiceNo() As Integer
        Get
            Return mInvoiceNo
        End Get
        Set(ByVal value As Integer)
            ' InvoiceNo and CashWithdrawalDate are not part of validation, so any value is
            ' accepted.
            If ChangeProperty(mInvoiceNo, value) Then OnPropertyChange("InvoiceNo")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.NormalText, "g", 100, "Dato")>
    Public Property CashWithdrawalDate() As Date
        Get
            Return mCashWithdrawalDate
        End Get
        Set(ByVal value As Date)
            If ChangeProperty(mCashWithdrawalDate, value) Then OnPropertyChange("CashWithdrawalDate")
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.Child, "", 110, "Dagsoppgjørsgruppe")>
    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            ' Same lazy pattern as Employee. Its ID is saved but never validated, so a zero group
            ' is allowed.
            If mSelviFenGroup Is Nothing Then
                mSelviFenGroup = New SelviFenGroup(mSelviFenGroupID)
                AddHandler mSelviFenGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property

    ''' <summary>
    ''' Deletes by parameterised ID on a connection it opens if needed, and it closes the connection
    ''' whatever the outcome.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        SqlCmd.Parameters.AddWithValue("CashWithdrawalID", mID)
        SqlCmd.CommandText = "delete from CashWithdrawals where CashWithdrawalID=@CashWithdrawalID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error. It becomes a warning naming the raw
            ' stored amount and the blocking table, and every other SQL error is rethrown
            ' unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAmount, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader given, it builds its own query and appends Filter as raw SQL text. With a
    ''' caller's reader it only reads that reader's next row. Columns are read by position, so the
    ''' select order must match.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            SqlCmd.CommandText = "Select CashWithdrawalID, Amount, Description, EmployeeID, InvoiceNo, CashWithdrawalDate, SelviFenGroupID from CashWithdrawals"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
            ' also releases the connection.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            mID = CInt(SqlReader(0))
            mAmount = CDec(IsNull(SqlReader(1), 0))
            mDescription = CStr(IsNull(SqlReader(2), 0))
            mEmployeeID = CInt(IsNull(SqlReader(3), 0))
            mInvoiceNo = CInt(IsNull(SqlReader(4), 0))
            mCashWithdrawalDate = CDate(IsNull(SqlReader(5), 0))
            mSelviFenGroupID = CInt(IsNull(SqlReader(6), 0))
            ' Callers that pass False keep the reader open for further rows.
            If CloseReader Then SqlReader.Close()
            ' Children that already exist are given the new IDs so they match the fetched row.
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.ID = mSelviFenGroupID
            ValidateMe()
            ' The object is marked clean and unchanged only after all fields are set, and the
            ' event with an empty name covers every property at once.
            SetObjectState(IObjectBase.ObjectStateEnum.clean)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is found, the reader is closed even if the caller supplied it.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' mSqlId names the key column for the framework. The early ValidateMe leaves a fresh object
    ''' invalid: its amount is zero, its description is empty and no employee is set.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "CashWithdrawalID"
        mDescription = String.Empty
        mCashWithdrawalDate = Now()
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Clears the deposit flag and any loaded children too, so a reused object starts as a plain
    ''' withdrawal.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mAmount = 0
        mSelviFenGroupID = 0
        mDeposit = False
        mDescription = String.Empty
        mEmployeeID = 0
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.Clear()
        mInvoiceNo = 0
        mCashWithdrawalDate = Now()
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid object is never written. Instead a warning with the collected messages is
        ' thrown.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()


            Dim SqlCmd = SqlCon.CreateCommand()
            SqlCmd.Parameters.AddWithValue("Amount", mAmount)
            ' Descriptions are cut to 50 characters before saving.
            SqlCmd.Parameters.AddWithValue("Description", Left(mDescription, 50))
            ' IsNullIDDB takes the ID from the linked object when it exists and otherwise uses the
            ' stored ID.
            SqlCmd.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            SqlCmd.Parameters.AddWithValue("InvoiceNo", mInvoiceNo)

            SqlCmd.Parameters.AddWithValue("CashWithdrawalDate", mCashWithdrawalDate)
            SqlCmd.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))
            If mID = 0 Then
                ' OUTPUT returns the new identity value, and ExecuteScalar then stores it as mID
                ' before IdChanged is raised.
                SqlCmd.CommandText = "Insert into CashWithdrawals (Amount, Description, EmployeeID, InvoiceNo, CashWithdrawalDate, SelviFenGroupID) output inserted.CashWithdrawalID Values (@Amount, @Description, @EmployeeID, @InvoiceNo, @CashWithdrawalDate, @SelviFenGroupID)"

                ChangeProperty(mID, CInt(SqlCmd.ExecuteScalar))
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("CashWithdrawalID", mID)
                SqlCmd.CommandText = "Update CashWithdrawals set Amount=@Amount, Description=@Description, EmployeeID=@EmployeeID, InvoiceNo=@InvoiceNo, CashWithdrawalDate=@CashWithdrawalDate, SelviFenGroupID=@SelviFenGroupID where CashWithdrawalID=@CashWithdrawalID"

                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Uttaket er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' The amount is checked only while the record is unsaved. Example: with the deposit flag set,
    ''' Amount=200 stores -200, and -(-200)=200&gt;0 passes. A withdrawal of -50 fails.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mID = 0 Then
            If Not If(mDeposit, -mAmount, mAmount) > 0 Then mError = "Du må angi et positivt beløp"
        End If
        If mDescription = String.Empty Then mError &= vbNewLine & "Du må skrive noe i beskrivelse"

        ' The employee is required. Its ID comes from the loaded Employee when present, otherwise
        ' from the stored ID.
        If ISNullID(mEmployee, mEmployeeID) = 0 Then mError &= vbNewLine & "Medarbeider ikke valgt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Raised by a linked object whose ID changes, for example when a new employee is picked. It
    ''' marks this record changed and dirty so it gets saved, then revalidates.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.dirty)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Only the flag changes, not the stored amount. Example: Amount=100 stores 100, and a later
    ''' SetDeposit(True) makes Amount read -100, which fails validation on a new record. So set the
    ''' flag before setting Amount.
    ''' </summary>
    Public Sub SetDeposit(ByVal value As Boolean)
        mDeposit = value
    End Sub
    Public Function GetDeposit() As Boolean
        Return mDeposit
    End Function


    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No error is reported per column. All messages come through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property


End Class


<ALTALIOClass("BBSID,Name,Amount", "BBSID")>
Public Class SelviFenLine
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild

    Private mItuCard As ITUCard
    ''' <summary>
    ''' Set only by the parent constructor. mParentID is filled from the database, and either one
    ''' satisfies validation.
    ''' </summary>
    Private mParent As SelviFen
    Private mParentID As Integer
    Private mBBSID As Integer
    Private mAmount As Decimal
    Private mError As String
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Parent As PELLANOR.ObjectBase)
        ' CType throws if the parent is not a SelviFen.
        mParent = CType(Parent, SelviFen)
        MyBase.Init()
    End Sub

    <ALTALIOAttribute(PropertyType.NormalText, "", 100, "BBSID")>
    Public Property BBSID() As Integer
        Get
            Return mBBSID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mBBSID, value) Then
                ' The card is refetched only if it was already loaded. Otherwise the next Name,
                ' Account or ITUCard access loads it with the new BBSID.
                If mItuCard IsNot Nothing Then mItuCard.Fetch("BBSID=" & mBBSID)
                OnPropertyChange("BBSID")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.NormalText, "n", 70, "Beløp")>
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mAmount, value) Then
                OnPropertyChange("Amount")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.NormalText, "", 100, "Name")>
    Public ReadOnly Property Name() As String
        Get
            ' Name, Account and ITUCard share one card object, fetched by the BBSID current at
            ' first access.
            If mItuCard Is Nothing Then
                mItuCard = New ITUCard
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If

            Return mItuCard.Name
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.NormalText, "", 100, "Konto")>
    Public ReadOnly Property Account() As String
        Get
            If mItuCard Is Nothing Then
                mItuCard = New ITUCard
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If

            Return CStr(mItuCard.Account)
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Child, "", 100, "Bankkort")>
    Public ReadOnly Property ITUCard() As ITUCard
        Get
            If mItuCard Is Nothing Then
                mItuCard = New ITUCard
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If

            Return mItuCard
        End Get
    End Property

    ''' <summary>
    ''' Only amount and BBSID are reset. The parent link and any loaded card remain.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mAmount = 0
        mBBSID = 0
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        SqlCmd.Parameters.AddWithValue("SelviFenLineID", mID)
        SqlCmd.CommandText = "Delete from SelviFenLines where SelviFenLineID=@SelviFenLineID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' Same constraint handling as CashWithdrawal, but the message uses the card name,
            ' which may trigger a card fetch.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Works like CashWithdrawal.FetchMe, but the line is not revalidated after loading.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            SqlCmd.CommandText = "Select SelviFenLineID, SelviFenID, BBSID, Amount from SelviFenLines"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            mID = CInt(SqlReader(0))
            ' The parent settlement's ID is kept so that SaveMe can write it back when no parent
            ' object is attached.
            mParentID = CInt(IsNull(SqlReader(1), 0))
            mBBSID = CInt(IsNull(SqlReader(2), 0))
            mAmount = CDec(IsNull(SqlReader(3), 0))
            If CloseReader Then SqlReader.Close()
            If mItuCard IsNot Nothing Then mItuCard.Fetch("BBSID=" & mBBSID)
            SetObjectState(IObjectBase.ObjectStateEnum.clean)
            SetIsChanged(False)
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "SelviFenLineID"
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            ' The ID is taken from the parent object when one is attached, so a newly saved
            ' parent's ID is used.
            SqlCmd.Parameters.AddWithValue("SelviFenID", IsNullIDDB(mParent, mParentID))
            SqlCmd.Parameters.AddWithValue("BBSID", mBBSID)
            SqlCmd.Parameters.AddWithValue("Amount", mAmount)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            If mID = 0 Then
                ' The new line's identity comes back through OUTPUT and becomes mID.
                SqlCmd.CommandText = "Insert into SelviFenLines (SelviFenID, BBSID, Amount) output inserted.SelviFenLineID values (@SelviFenID, @BBSID, @Amount)"
                ChangeProperty(mID, CInt(SqlCmd.ExecuteScalar))
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("SelviFenLineID", mID)
                SqlCmd.CommandText = "Update SelviFenLines set SelviFenID=@SelviFenID, BBSID=@BBSID, Amount=@Amount where SelviFenLineID=@SelviFenLineID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Oppgjørslinjen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' A parent is required. The filter is used only when Reader is Nothing. With a shared reader,
    ''' each call consumes one row and leaves the reader open until a call finds no row and closes
    ''' it.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        If Parent Is Nothing Then Throw New Exception("Oppgjør ikke angitt")
        Return FetchMe(Reader, "SelviFenID=" & Parent.ID, False)
    End Function

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Valid as soon as either a parent object or a stored parent ID exists.
        If mParent Is Nothing AndAlso mParentID = 0 Then mError &= "Må tilhøre et oppgjør"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


End Class
