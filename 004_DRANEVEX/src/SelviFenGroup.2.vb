' Represents one row of the SelviFenGroups table as an editable object. The constructors and
' FetchMe load its columns into the m-fields, and the setters change them through ChangeProperty,
' re-running ValidateMe where a rule depends on the value. SaveMe inserts when mID is 0 and
' updates otherwise, and it refuses to write while ValidateMe has left text in mError. Department
' and MachineGroup are built lazily from stored IDs and mark this group changed when their IDs
' move. Shared members keep one group for the current computer and pick either it or an employee's
' own group, depending on its MachineType.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

''' <summary>
''' The first argument lists ID and the public properties in one comma-separated string; the second
''' argument names Name on its own.
''' </summary>
<ALTALIOClass("ID,MachineType,MachineId,Name,Status,Change" & _
          ",CashBalance,UseCashDeposit,CashAccount,UseCalculatedValues" & _
          ",Department,MachineGroup", "Name")> _
Public Class SelviFenGroup
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    ''' <summary>
    ''' Stays Nothing until MachineGroup is first read; until then mMachineGroupId alone holds the
    ''' link, and FetchMe, ClearMe and SaveMe each handle both cases.
    ''' </summary>
    Private mMachineGroup As MachineGroup
    Private mMachineGroupId As Integer
    ''' <summary>
    ''' Lazily created like mMachineGroup, with mDepartmentId holding the link until then.
    ''' </summary>
    Private mDepartment As Department
    Private mDepartmentId As Integer
    Private mCashAccount As Integer
    Private mName As String
    Private mUseCalculatedValues As Boolean
    Private mChange As Decimal
    Private mCashBalance As Decimal
    Private mUseCashDeposit As Boolean
    Private mMachineId As String
    Private mMachineType As MachineType
    Private mStatus As SelviFenGroupStatus
    ''' <summary>
    ''' Collects the messages of every failed rule in ValidateMe, concatenated; empty means valid,
    ''' and SaveMe appends it to its exception text.
    ''' </summary>
    Private mError As String

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 skips the database. Otherwise the row with that SelviFenGroupID is fetched, and
    ''' when no row matches, the object falls back to the same initial state as the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "SelviFenGroupID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' The name goes straight into the field, bypassing the setter, so ValidateMe is called by hand
    ''' to replace the blank-name error left by the initial empty name.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Init()
        mName = Name
        ValidateMe()
    End Sub

#End Region

#Region "Properties"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Navn")> _
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Only a real change notifies and re-validates; Name feeds the blank-name rule.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Bruk beregnede verdier")> _
    Public Property UseCalculatedValues As Boolean
        Get
            Return mUseCalculatedValues
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mUseCalculatedValues, Value) Then
                OnPropertyChange("UseCalculatedValues")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Beholdning")> _
    Public Property CashBalance As Decimal
        Get
            Return mCashBalance
        End Get
        Set(ByVal Value As Decimal)
            ' No rule in ValidateMe reads the balance, so this setter does not re-validate.
            If ChangeProperty(mCashBalance, Value) Then
                OnPropertyChange("CashBalance")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Standard veksel")> _
    Public Property Change As Decimal
        Get
            Return mChange
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mChange, Value) Then
                OnPropertyChange("Change")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Akkumuler beholdning")> _
    Public Property UseCashDeposit As Boolean
        Get
            Return mUseCashDeposit
        End Get
        Set(ByVal Value As Boolean)
            ' UseCashDeposit takes part in the rule against cash deposit on Employee groups, so a
            ' change re-validates.
            If ChangeProperty(mUseCashDeposit, Value) Then
                OnPropertyChange("UseCashDeposit")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Kassekonto")> _
    Public Property CashAccount As Integer
        Get
            Return mCashAccount
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mCashAccount, Value) Then
                OnPropertyChange("CashAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "MaskinId")> _
    Public ReadOnly Property MachineId As String
        Get
            Return mMachineId
        End Get
    End Property
    ''' <summary>
    ''' Looks first for a saved group with this machine ID; when Fetch finds one, that row is what
    ''' this object holds. Otherwise, unless DenyCreate forbids it, any previously loaded group is
    ''' cleared so its ID and fields are not carried over, and only the machine ID is set, leaving
    ''' an unsaved group.
    ''' </summary>
    Public Sub SetMachineId(ByVal value As String)
        ' Single quotes are doubled because the value is spliced into the SQL filter text, e.g.
        ' a'b becomes a''b.
        If Not Fetch("MachineId='" & value.Replace("'", "''") & "'") Then
            If DenyCreate Then
                Throw New WarningException("MachineId ikke funnet")
            End If
            ' Clear runs only when an earlier fetch left a non-zero mID; a fresh object has
            ' nothing to reset.
            If mID <> 0 Then
                Clear()
            End If
            ChangeProperty(mMachineId, value)
            OnPropertyChange("MachineId")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Maskintype")> _
    Public Property MachineType As MachineType
        Get
            Return mMachineType
        End Get
        Set(ByVal Value As MachineType)
            ' Three guards run in order before any change: a group already typed Employee cannot
            ' be retyped, no group may be set to Employee here, and a group whose status is InUse
            ' keeps its type. SetMachineType bypasses all three.
            If mMachineType = Global.DRANEVEX.MachineType.Employee Then
                Throw New WarningException("Kan ikke endre en gruppe generert av systemet")
            End If

            If Value = Global.DRANEVEX.MachineType.Employee Then
                Throw New WarningException("Kan ikke sette typen til en systemgruppe")
            End If

            If mStatus = SelviFenGroupStatus.InUse Then
                Throw New WarningException("Kan ikke endre maskintypen på en gruppe som er i bruk. Kjør dagsoppgjør først.")
            End If

            If ChangeProperty(mMachineType, Value) Then
                OnPropertyChange("MachineType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.LinkedProperty, "", 100, "Maskingruppe")> _
    Public ReadOnly Property MachineGroup As MachineGroup
        Get
            ' Created on first read from mMachineGroupId and subscribed to IdChanged, so pointing
            ' the returned object at another ID marks this group changed.
            If mMachineGroup Is Nothing Then
                mMachineGroup = New MachineGroup(mMachineGroupId)
                AddHandler mMachineGroup.IdChanged, AddressOf LinkedPropertyIDChanged
            End If
            Return mMachineGroup
        End Get
    End Property

    ''' <summary>
    ''' Sets the type without the property's guards; GetCurrentDtg uses it to type an employee's own
    ''' group as Employee, which the setter rejects.
    ''' </summary>
    Public Sub SetMachineType(ByVal value As MachineType)
        If ChangeProperty(mMachineType, value) Then
            OnPropertyChange("MachineType")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Status")> _
    Public ReadOnly Property Status() As SelviFenGroupStatus
        Get
            Return mStatus
        End Get
    End Property
    ''' <summary>
    ''' Changes the read-only Status from outside without re-validating, since no rule reads it.
    ''' </summary>
    Public Sub SetStatus(ByVal value As SelviFenGroupStatus)
        If ChangeProperty(mStatus, value) Then
            OnPropertyChange("Status")
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.LinkedProperty, "", 100, "Avdeling for betalingsmidler")> _
    Public ReadOnly Property Department As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = New Department(mDepartmentId)
                AddHandler mDepartment.IdChanged, AddressOf LinkedPropertyIDChanged
            End If
            Return mDepartment
        End Get
    End Property

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Deletes the row by its ID; the Finally block closes the connection whether the delete
    ''' succeeds or fails.
    ''' </summary>
    Protected Overloads Overrides Sub DeleteMe()
        Dim dc As SqlCommand = SqlCon.CreateCommand

        dc.Parameters.AddWithValue("SelviFenGroupID", mID)
        dc.CommandText = "Delete from SelviFenGroups where SelviFenGroupID=@SelviFenGroupID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            dc.ExecuteNonQuery()
        Catch tEx As SqlException
            ' SQL Server error 547 is a constraint conflict, here another table still referring to
            ' this group; it becomes a warning naming the group and the table taken from the
            ' message, while every other SQL error is rethrown unchanged.
            If tEx.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(tEx.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Either runs its own query with Filter appended as raw SQL after where, or keeps reading from
    ''' a reader the caller passes in, which lets one reader fill several objects, one row per call.
    ''' Returns False and closes the reader when no row remains.
    ''' </summary>
    Protected Overloads Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim dc As SqlCommand = SqlCon.CreateCommand

            dc.CommandText = "Select SelviFenGroupID, Name, UseCalculatedValues, Change, CashBalance, UseCashDeposit, CashAccount" & _
                      ", MachineId, MachineType, Status, DepartmentId, MachineGroupId from SelviFenGroups"
            If Filter <> "" Then
                dc.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = dc.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' The indexes 0 to 11 below follow the order of the select list and must stay aligned with
        ' it.
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mName = IsNull(SqlReader.Item(1), String.Empty)
            mUseCalculatedValues = IsNull(SqlReader.Item(2), False)
            mChange = IsNull(SqlReader.Item(3), 0)
            mCashBalance = IsNull(SqlReader.Item(4), 0)
            mUseCashDeposit = IsNull(SqlReader.Item(5), False)
            mCashAccount = IsNull(SqlReader.Item(6), 0)
            ' Null columns fall back to defaults: empty machine ID, type NotInUse, status Idle,
            ' and department or machine group ID 0.
            If SqlReader.IsDBNull(7) Then
                mMachineId = String.Empty
            Else
                mMachineId = SqlReader.GetString(7)
            End If
            If SqlReader.IsDBNull(8) Then
                mMachineType = Global.DRANEVEX.MachineType.NotInUse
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

            ' With CloseReader False the reader stays open for the caller's next row.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Linked objects created earlier are repointed to the newly loaded IDs; ones not yet
            ' created pick up the new IDs on first read.
            If Not mDepartment Is Nothing Then
                mDepartment.ID = mDepartmentId
            End If
            If Not mMachineGroup Is Nothing Then
                mMachineGroup.ID = mMachineGroupId
            End If
            ' After loading, the object counts as existing and unchanged; the empty property name
            ' tells listeners that every property may have changed.
            SetObjectState(IObjectBase.ObjectStateEnum.exist)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overloads Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim dc As SqlCommand = SqlCon.CreateCommand

            dc.Parameters.AddWithValue("Name", mName)
            dc.Parameters.AddWithValue("UseCalculatedValues", mUseCalculatedValues)
            dc.Parameters.AddWithValue("Change", mChange)
            dc.Parameters.AddWithValue("CashBalance", mCashBalance)
            dc.Parameters.AddWithValue("UseCashDeposit", mUseCashDeposit)
            dc.Parameters.AddWithValue("CashAccount", mCashAccount)
            dc.Parameters.AddWithValue("MachineId", mMachineId)
            dc.Parameters.AddWithValue("MachineType", mMachineType)
            dc.Parameters.AddWithValue("Status", mStatus)
            ' Both the linked object and the stored ID are passed, so the value written is
            ' available even when the linked object was never created.
            dc.Parameters.AddWithValue("DepartmentId", IsNullIDDB(mDepartment, mDepartmentId))
            dc.Parameters.AddWithValue("MachineGroupId", IsNullIDDB(mMachineGroup, mMachineGroupId))

            ' mID 0 marks a group never saved; the insert returns the new key through OUTPUT
            ' inserted.SelviFenGroupID, which becomes mID and raises the ID notifications.
            If mID = 0 Then
                dc.CommandText = "Insert into SelviFenGroups (Name, UseCalculatedValues, Change, CashBalance, UseCashDeposit, CashAccount" & _
                      ", MachineId, MachineType, Status, DepartmentId, MachineGroupId) output inserted.SelviFenGroupID Values (@Name, @UseCalculatedValues, @Change, @CashBalance, @UseCashDeposit, @CashAccount" & _
                      ", @MachineId, @MachineType, @Status, @DepartmentId, @MachineGroupId)"
                ChangeProperty(mID, Convert.ToInt32(dc.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                dc.Parameters.AddWithValue("SelviFenGroupID", mID)
                dc.CommandText = "Update SelviFenGroups set Name=@Name, UseCalculatedValues=@UseCalculatedValues, Change=@Change" & _
                    ", CashBalance=@CashBalance, UseCashDeposit=@UseCashDeposit, CashAccount=@CashAccount, MachineId=@MachineId" & _
                    ", MachineType=@MachineType, Status=@Status, DepartmentId=@DepartmentId, MachineGroupId=@MachineGroupId where SelviFenGroupID=@SelviFenGroupID"
                dc.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' An invalid group is never written; the warning carries the collected rule messages.
            Throw New WarningException("Dagsoppgjørsgruppen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Each rule appends to mError rather than replacing it, so an Employee group with a blank name
    ''' and UseCashDeposit set reports both messages in one string.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt."
        End If

        If mMachineType = Global.DRANEVEX.MachineType.Employee AndAlso _
            mUseCashDeposit Then
            mError &= "Kan ikke bruke løpende veksel på ansatt med pengebelte"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Records SelviFenGroupID as the key column in mSqlId and gives the string fields empty values
    ''' so ValidateMe can read mName.Length; the object starts invalid because the name is blank.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "SelviFenGroupID"
        mName = String.Empty
        mMachineId = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every field to its empty state. Linked objects are cleared in place rather than
    ''' dropped, so their IdChanged subscriptions stay, and mError is set directly instead of
    ''' through ValidateMe. Nothing assigned to the Decimal and Integer fields means 0.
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
        mCashAccount = Nothing
        mCashBalance = Nothing
        mUseCashDeposit = False
        mMachineId = String.Empty
        mMachineType = Global.DRANEVEX.MachineType.NotInUse
        mStatus = SelviFenGroupStatus.Idle
        mError = "Navn kan ikke være blankt"
    End Sub
#End Region

#Region "Public Methods"
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column errors are reported; every message comes through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Orders groups by name with culture-sensitive string comparison; obj must be a SelviFenGroup,
    ''' otherwise the cast throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return mName.CompareTo(CType(obj, SelviFenGroup).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region

    ''' <summary>
    ''' Handles IdChanged from the lazy Department and MachineGroup: a new linked ID marks this
    ''' group changed, sets its state to existNotFetched and raises a change for all properties.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.existNotFetched)
        OnPropertyChange(String.Empty)
    End Sub

#Region "Shared"
    ''' <summary>
    ''' Process-wide cache for the group of the computer the program runs on, created on first
    ''' access to MachineDtg.
    ''' </summary>
    Public Shared mMachineDtg As SelviFenGroup
    Public Shared ReadOnly Property MachineDtg() As SelviFenGroup
        Get
            If mMachineDtg Is Nothing Then
                mMachineDtg = New SelviFenGroup()
            End If
            Return mMachineDtg
        End Get
    End Property

    ''' <summary>
    ''' Binds MachineDtg to this computer, using the licence's unique identification as machine ID.
    ''' If no saved group has that ID, a new one is named after the computer and saved.
    ''' GetCurrentDtg reads MachineDtg.MachineType, so it reflects the stored row only after this
    ''' has run.
    ''' </summary>
    Public Shared Sub MatchMachineToDtg()
        MachineDtg.ResetSqlConnection()
        MachineDtg.SetMachineId(Licence.GetUniqueIdentification(False).ToString)
        If MachineDtg.ID = 0 Then
            MachineDtg.Name = My.Computer.Name
            MachineDtg.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' On a Mobile machine the employee's own group is returned; any other machine type gets the
    ''' shared machine group.
    ''' </summary>
    Public Shared Function GetCurrentDtg(ByVal employeeDtg As SelviFenGroup) As SelviFenGroup
        If MachineDtg.MachineType = Global.DRANEVEX.MachineType.Mobile Then
            Return employeeDtg
        Else
            Return MachineDtg
        End If
    End Function

    ''' <summary>
    ''' Makes the same choice, but looks up the employee's group by the employee ID stored as its
    ''' machine ID, and creates it when missing, named after the employee, typed Employee and saved.
    ''' SetMachineType is used because the MachineType setter rejects Employee. Each call builds a
    ''' new instance.
    ''' </summary>
    Public Shared Function GetCurrentDtg(ByVal employee As Employee) As SelviFenGroup
        If MachineDtg.MachineType = Global.DRANEVEX.MachineType.Mobile Then
            Dim dtg As New SelviFenGroup
            dtg.SetMachineId(CStr(employee.ID))
            If dtg.ID = 0 Then
                dtg.Name = employee.Name
                dtg.SetMachineType(Global.DRANEVEX.MachineType.Employee)
                dtg.AcceptChanges()
            End If
            Return dtg
        Else
            Return MachineDtg
        End If
    End Function
#End Region

End Class
