' Loads, saves and deletes one row of the SelviFenGroups table through the base class's FetchMe,
' SaveMe, DeleteMe, InitMe and ClearMe overrides. Each property setter records a change only when
' ChangeProperty reports one, raises a change notification and, for fields the rules read, re-runs
' ValidateMe, whose messages are exposed through IDataErrorInfo.Error. Department and MachineGroup
' are built lazily from stored ids, and any id change on them marks this group as edited. The
' shared MachineDtg holds the workstation's own group: MatchMachineToDtg must fill it before
' either GetCurrentDtg overload reads its MachineType.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms

<ALTALIOClassAttribute("ID,MachineType,MachineId,Name,Status,Change,CashBalance,UseCashDeposit,CashAccount,UseCalculatedValues,Department,MachineGroup", "Name")> _
Public Class SelviFenGroup
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    ''' <summary>
    ''' Each linked object is paired with the id read from the database; the id is used only until
    ''' the object is first created, after which FetchMe repoints the object instead.
    ''' </summary>
    Private mMachineGroup As MachineGroup
    Dim mMachineGroupId As Integer
    Private mDepartment As Department
    Dim mDepartmentId As Integer
    Dim mCashAccount As Integer
    Dim mName As String
    Dim mUseCalculatedValues As Boolean
    Dim mChange As Decimal
    Dim mCashBalance As Decimal
    Dim mUseCashDeposit As Boolean
    Private mMachineId As String
    Private mMachineType As MachineType
    Private mStatus As SelviFenGroupStatus

    ''' <summary>
    ''' Holds the current validation messages, empty when the group is valid; SaveMe appends it to
    ''' its exception text.
    ''' </summary>
    Dim mError As String
    ''' <summary>
    ''' Public backing field for MachineDtg, shared by every caller in the process.
    ''' </summary>
    Public Shared mMachineDtg As SelviFenGroup

    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves a freshly initialised group; FetchMe gets
    ''' Nothing as reader, so it runs its own query and closes the reader afterwards.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Me.FetchMe(Nothing, "SelviFenGroupID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        mName = Name
        ' Validated at once so IsValid reflects the supplied name, for example an empty name makes
        ' the group invalid.
        ValidateMe()
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                MyBase.OnPropertyChange("Name")
                ' Revalidated because a blank name is the first validation rule.
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Bruk beregnede verdier")>
    Public Property UseCalculatedValues As Boolean
        Get
            Return mUseCalculatedValues
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUseCalculatedValues, value) Then
                MyBase.OnPropertyChange("UseCalculatedValues")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Beholdning")>
    Public Property CashBalance As Decimal
        Get
            Return mCashBalance
        End Get
        Set(ByVal value As Decimal)
            ' No revalidation here or for Change and CashAccount, since ValidateMe reads none of
            ' them.
            If ChangeProperty(mCashBalance, value) Then
                MyBase.OnPropertyChange("CashBalance")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Standard veksel")>
    Public Property Change As Decimal
        Get
            Return mChange
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mChange, value) Then
                MyBase.OnPropertyChange("Change")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Akkumuler beholdning")>
    Public Property UseCashDeposit As Boolean
        Get
            Return mUseCashDeposit
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUseCashDeposit, value) Then
                MyBase.OnPropertyChange("UseCashDeposit")
                ' Revalidated because cash deposit is not allowed together with the Employee
                ' machine type.
                Me.ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Kassekonto")>
    Public Property CashAccount As Integer
        Get
            Return mCashAccount
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mCashAccount, value) Then
                MyBase.OnPropertyChange("CashAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "MaskinId")>
    Public ReadOnly Property MachineId As String
        Get
            Return mMachineId
        End Get
    End Property

    ''' <summary>
    ''' Looks up a row by machine id; if found, this object becomes that group, otherwise it is
    ''' turned into an unsaved group carrying the id, so a later save inserts it.
    ''' </summary>
    Public Sub SetMachineId(ByVal value As String)
        ' Single quotes are doubled so the value stays inside the SQL literal, e.g. PC'1 becomes
        ' MachineId='PC''1'.
        If Not Me.Fetch("MachineId='" & value.Replace("'", "''") & "'") Then
            If Me.DenyCreate Then
                Throw New WarningException("MachineId ikke funnet")
            End If
            ' Clearing is needed only when a previously loaded row is still held, so the new
            ' machine id is not saved over that row.
            If mID <> 0 Then
                Me.Clear()
            End If
            ChangeProperty(mMachineId, value)
            MyBase.OnPropertyChange("MachineId")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Maskintype")>
    Public Property MachineType As MachineType
        Get
            Return mMachineType
        End Get
        Set(ByVal value As MachineType)
            ' Groups of type Employee can never change type through this property, and no group
            ' can be set to Employee here; only SetMachineType bypasses these checks.
            If mMachineType = MachineType.Employee Then
                Throw New WarningException("Kan ikke endre en gruppe generert av systemet")
            End If
            If value = MachineType.Employee Then
                Throw New WarningException("Kan ikke sette typen til en systemgruppe")
            End If
            ' A group in use must go through day settlement, which resets its status, before its
            ' type may change.
            If mStatus = SelviFenGroupStatus.InUse Then
                Throw New WarningException("Kan ikke endre maskintypen på en gruppe som er i bruk. Kjør dagsoppgjør først.")
            End If
            If MyBase.ChangeProperty(mMachineType, value) Then
                MyBase.OnPropertyChange("MachineType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Maskingruppe")>
    Public ReadOnly Property MachineGroup As MachineGroup
        Get
            ' Created on first access; the handler makes a later id switch on the linked group
            ' mark this group as edited.
            If mMachineGroup Is Nothing Then
                mMachineGroup = New MachineGroup(mMachineGroupId)
                AddHandler mMachineGroup.IdChanged, AddressOf LinkedPropertyIDChanged
            End If
            Return mMachineGroup
        End Get
    End Property

    ''' <summary>
    ''' Sets the type without any of the guards in the MachineType setter; GetCurrentDtg uses it to
    ''' mark a new group as Employee.
    ''' </summary>
    Public Sub SetMachineType(ByVal value As MachineType)
        If MyBase.ChangeProperty(mMachineType, value) Then
            MyBase.OnPropertyChange("MachineType")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Status")>
    Public ReadOnly Property Status As SelviFenGroupStatus
        Get
            Return mStatus
        End Get
    End Property

    ''' <summary>
    ''' Status has no public setter, so this is the only way to change it besides loading a row.
    ''' </summary>
    Public Sub SetStatus(value As SelviFenGroupStatus)
        If MyBase.ChangeProperty(mStatus, value) Then
            MyBase.OnPropertyChange("Status")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Avdeling for betalingsmidler")>
    Public ReadOnly Property Department As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = New Department(mDepartmentId)
                AddHandler mDepartment.IdChanged, AddressOf LinkedPropertyIDChanged
            End If
            Return mDepartment
        End Get
    End Property

    ''' <summary>
    ''' Deletes the row by id and always closes the connection in Finally, whether the delete
    ''' succeeds or fails.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim sc As SqlCommand = SqlCon.CreateCommand
        sc.Parameters.AddWithValue("SelviFenGroupID", mID)
        sc.CommandText = "Delete from SelviFenGroups where SelviFenGroupID=@SelviFenGroupID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            sc.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict; it becomes a WarningException naming
            ' this group and the referencing table, while any other error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A caller walking a multi-row result passes its own reader and CloseReader False so the
    ''' reader stays open for the next row; with Nothing the query is built here from Filter, which
    ''' is appended as raw SQL.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sc As SqlCommand = SqlCon.CreateCommand
            'Indexen forutsettes å være den samme som feltnummer i select-setningen under.
            sc.CommandText = "Select SelviFenGroupID, Name, UseCalculatedValues, Change, CashBalance, UseCashDeposit, CashAccount, MachineId, MachineType, Status, DepartmentId, MachineGroupId from SelviFenGroups"
            If Filter <> "" Then
                sc.CommandText &= " where " & Filter

            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = sc.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mName = IsNull(SqlReader(1), String.Empty)
            mUseCalculatedValues = IsNull(SqlReader(2), False)
            mChange = IsNull(SqlReader(3), 0)
            mCashBalance = IsNull(SqlReader(4), 0)
            mUseCashDeposit = IsNull(SqlReader(5), False)
            mCashAccount = IsNull(SqlReader(6), 0)
            If SqlReader.IsDBNull(7) Then
                mMachineId = String.Empty
            Else
                mMachineId = SqlReader.GetString(7)
            End If
            ' NULL columns fall back to the same defaults ClearMe uses: NotInUse type, Idle status
            ' and 0 for both linked ids.
            If SqlReader.IsDBNull(8) Then
                mMachineType = MachineType.NotInUse
            Else
                mMachineType = SqlReader.GetInt32(8)
            End If
            If SqlReader.IsDBNull(9) Then
                mStatus = SelviFenGroupStatus.Idle
            Else
                mStatus = SqlReader.GetInt32(9)
            End If
            If SqlReader.IsDBNull(10) Then
                mDepartmentId = 0
            Else
                mDepartmentId = SqlReader.GetInt32(10)
            End If
            If SqlReader.IsDBNull(11) Then
                mMachineGroupId = 0
            Else
                mMachineGroupId = SqlReader.GetInt32(11)
            End If
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Existing linked objects are repointed rather than replaced, so their IdChanged
            ' handlers stay attached.
            If Not mDepartment Is Nothing Then
                mDepartment.ID = mDepartmentId
            End If
            If Not mMachineGroup Is Nothing Then
                mMachineGroup.ID = mMachineGroupId
            End If
            ' State is reset only after relinking, so if repointing a linked object raises
            ' IdChanged, the edited state it sets is overwritten and the loaded group ends up as
            ' Old and unchanged.
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Old)
            MyBase.SetIsChanged(False)
            ValidateMe()
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange("")
            Return True
        Else
            ' With no row the reader is closed regardless of CloseReader, and the fields keep
            ' their previous values.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Refuses to save an invalid group, throwing with the current messages; otherwise it inserts
    ''' when mID is 0 and updates otherwise.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim sc As SqlCommand = SqlCon.CreateCommand
            sc.Parameters.AddWithValue("Name", mName)
            sc.Parameters.AddWithValue("UseCalculatedValues", mUseCalculatedValues)
            sc.Parameters.AddWithValue("Change", mChange)
            sc.Parameters.AddWithValue("CashBalance", mCashBalance)
            sc.Parameters.AddWithValue("UseCashDeposit", mUseCashDeposit)
            sc.Parameters.AddWithValue("CashAccount", mCashAccount)
            sc.Parameters.AddWithValue("MachineId", mMachineId)
            sc.Parameters.AddWithValue("MachineType", mMachineType)
            sc.Parameters.AddWithValue("Status", mStatus)
            sc.Parameters.AddWithValue("DepartmentId", IsNullIDDB(mDepartment, mDepartmentId))
            sc.Parameters.AddWithValue("MachineGroupId", IsNullIDDB(mMachineGroup, mMachineGroupId))
            ' An insert reads the new key from the OUTPUT clause with ExecuteScalar, for example a
            ' new workstation group from MatchMachineToDtg gets its id here and raises IdChanged.
            If mID = 0 Then
                sc.CommandText = "Insert into SelviFenGroups (Name, UseCalculatedValues, Change, CashBalance, UseCashDeposit, CashAccount, MachineId, MachineType, Status, DepartmentId, MachineGroupId) " & _
                                 "output inserted.SelviFenGroupID " & _
                                 "Values (@Name, @UseCalculatedValues, @Change, @CashBalance, @UseCashDeposit, @CashAccount, @MachineId, @MachineType, @Status, @DepartmentId, @MachineGroupId)"
                Me.ChangeProperty(mID, Convert.ToInt32(sc.ExecuteScalar))
                MyBase.OnPropertyChange("ID")
                MyBase.OnIdChanged()
            Else
                sc.Parameters.AddWithValue("SelviFenGroupID", mID)
                sc.CommandText = "Update SelviFenGroups set Name=@Name, UseCalculatedValues=@UseCalculatedValues, Change=@Change, CashBalance=@CashBalance, UseCashDeposit=@UseCashDeposit, CashAccount=@CashAccount, MachineId=@MachineId, MachineType=@MachineType, Status=@Status, DepartmentId=@DepartmentId, MachineGroupId=@MachineGroupId where SelviFenGroupID=@SelviFenGroupID"
                sc.ExecuteNonQuery()
            End If
            ' The connection is closed only after a save that completes without an exception.
            SqlCon.Close()
        Else
            Throw New WarningException("Dagsoppgjørsgruppen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mError from scratch and sets IsValid to True only when both rules pass; it relies
    ''' on mName not being Nothing, which InitMe and ClearMe ensure.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt."
        End If
        If mMachineType = MachineType.Employee AndAlso mUseCashDeposit Then
            mError &= "Kan ikke bruke løpende veksel på ansatt med pengebelte"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        ' Names the key column the base class works with.
        mSqlId = "SelviFenGroupID"
        mName = String.Empty
        mMachineId = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every field to the defaults used for NULL columns; linked objects are cleared rather
    ''' than dropped, so their handlers remain.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mDepartmentId = 0
        mMachineGroupId = 0
        If Not mDepartment Is Nothing Then
            mDepartment.Clear()
        End If
        If Not mMachineGroup Is Nothing Then
            mMachineGroup.Clear()
        End If
        mUseCalculatedValues = False
        mChange = Nothing
        mCashAccount = 0
        mCashBalance = Nothing
        mUseCashDeposit = False
        mMachineId = String.Empty
        mMachineType = MachineType.NotInUse
        mStatus = SelviFenGroupStatus.Idle
        ' The name is now blank, so the blank-name message is set directly instead of calling
        ' ValidateMe.
        mError = "Navn kan ikke være blankt"
    End Sub

#Region "IDataErrorInfo Members"

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column messages are given; all errors come through Error.
            Return String.Empty
        End Get
    End Property
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Sorts groups by name using culture-sensitive string comparison; obj must be a
        ' SelviFenGroup.
        Return mName.CompareTo(DirectCast(obj, SelviFenGroup).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Marks the group as edited when a linked department or machine group switches id, so the next
    ''' save writes the new foreign key.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(IObjectBase.ObjectStateEnum.EditedNotEdited)
        MyBase.OnPropertyChange("")
    End Sub

    Public Shared ReadOnly Property MachineDtg As SelviFenGroup
        Get
            ' Created empty on first access; it stays a blank group until MatchMachineToDtg loads
            ' or creates the workstation's row.
            If mMachineDtg Is Nothing Then
                mMachineDtg = New SelviFenGroup
            End If
            Return mMachineDtg
        End Get
    End Property

    ''' <summary>
    ''' Binds the workstation to its group by the licence identifier; if no row exists, a group
    ''' named after the computer is created and committed through AcceptChanges.
    ''' </summary>
    Public Shared Sub MatchMachineToDtg()
        MachineDtg.ResetSqlConnection()
        MachineDtg.SetMachineId(Licence.GetUniqueIdentification(False).ToString())
        If MachineDtg.ID = 0 Then
            MachineDtg.Name = My.Computer.Name
            MachineDtg.AcceptChanges()
        End If
    End Sub

    Public Shared Function GetCurrentDtg(employeeDtg As SelviFenGroup) As SelviFenGroup
        ' On a Mobile workstation the employee's own group is returned, otherwise every caller
        ' shares the workstation group.
        If MachineDtg.MachineType = MachineType.Mobile Then
            Return employeeDtg
        Else
            Return MachineDtg
        End If
    End Function

    ''' <summary>
    ''' On a Mobile workstation it returns the employee's group, creating it on first use, keyed by
    ''' the employee ID as machine id, e.g. ID 42 gives MachineId '42'.
    ''' </summary>
    Public Shared Function GetCurrentDtg(employee As Employee) As SelviFenGroup
        If MachineDtg.MachineType = MachineType.Mobile Then
            Dim result As New SelviFenGroup
            result.SetMachineId(employee.ID)
            If result.ID = 0 Then
                result.Name = employee.Name
                ' SetMachineType is needed because the MachineType property refuses the Employee
                ' type.
                result.SetMachineType(MachineType.Employee)
                result.AcceptChanges()
            End If
            ' A new instance is built on every call, so changes made to one returned group are not
            ' seen by another until saved and fetched again.
            Return result
        Else
            Return MachineDtg
        End If
    End Function


End Class
