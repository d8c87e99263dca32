' Represents one booking of a resource and maps it to the ResourceAllocations table. Linked
' records (customer, resource, project, statuses and groups) are kept as raw IDs. Each becomes an
' object only when its property is first read, and each such object reports ID changes back
' through LinkedIDChanged, which revalidates and marks the booking changed. FetchMe loads a row
' into the fields and pushes the IDs into any linked objects that already exist. SaveMe requires
' IsValid, as set by ValidateMe, and writes the row inside a transaction that is rolled back when
' the bookings overlapping it on the same resource outnumber that resource's Quantity.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient


<ALTALIOClassAttribute("ID,Project.Name,Customer.Name,Description1,StartDateTime", "ID")>
Public Class ResourceAllocation
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region " Properties "

    <ALTALIOAttribute(PropertyType.Linked, "", 100, "Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            ' The customer is built from mCustomerID on first read, so a booking whose customer is
            ' never shown costs no lookup. The IdChanged handler makes a later change of the
            ' customer's ID count as an edit of this booking. The other linked properties below
            ' follow the same pattern.
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID) : AddHandler mCustomer.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mCustomer
        End Get
    End Property
    Private mCustomer As Customer
    ''' <summary>
    ''' The raw key is filled by FetchMe and reset by ClearMe. SaveMe hands both this and mCustomer
    ''' to IsNullIDDB, because the object exists only once Customer has been read.
    ''' </summary>
    Private mCustomerID As Integer

    <ALTALIOAttribute(PropertyType.Linked, "", 80, "Ressurs")>
    Public ReadOnly Property Resource As Resource
        Get
            ' SaveMe also reads Quantity through this property, so saving creates the Resource
            ' object if nothing has read it before.
            If mResource Is Nothing Then
                mResource = New Resource(mResourceID) : AddHandler mResource.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResource
        End Get
    End Property
    Private mResource As Resource
    Private mResourceID As Integer

    <DRANEVEXAttribute(PropertyType.String, "", 100, "Beskrivelse1", 7, "ResourceAllocation")>
    Public Property Description1 As String
        Get
            Return mDescription1
        End Get
        Set(ByVal value As String)
            ' Only this description revalidates on change; the other two only raise the
            ' notification.
            If ChangeProperty(mDescription1, value) Then
                ValidateMe()
                OnPropertyChange("Description1")
            End If
        End Set
    End Property
    Private mDescription1 As String

    <DRANEVEXAttribute(PropertyType.String, "", 100, "Beskrivelse2", 8, "ResourceAllocation")>
    Public Property Description2 As String
        Get
            Return mDescription2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription2, value) Then OnPropertyChange("Description2")
        End Set
    End Property
    Private mDescription2 As String

    <DRANEVEXAttribute(PropertyType.String, "", 100, "Beskrivelse3", 9, "ResourceAllocation")>
    Public Property Description3 As String
        Get
            Return mDescription3
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription3, value) Then OnPropertyChange("Description3")
        End Set
    End Property
    Private mDescription3 As String

    <DRANEVEXAttribute(PropertyType.Linked, "", 90, "Status1", 10, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationStatus1 As ResourceAllocationStatus1
        Get
            If mResourceAllocationStatus1 Is Nothing Then
                mResourceAllocationStatus1 = New ResourceAllocationStatus1(mResourceAllocationStatus1ID) : AddHandler mResourceAllocationStatus1.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationStatus1
        End Get
    End Property
    Private mResourceAllocationStatus1 As ResourceAllocationStatus1
    Private mResourceAllocationStatus1ID As Integer

    <DRANEVEXAttribute(PropertyType.Linked, "", 90, "Status2", 11, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationStatus2 As ResourceAllocationStatus2
        Get
            If mResourceAllocationStatus2 Is Nothing Then
                mResourceAllocationStatus2 = New ResourceAllocationStatus2(mResourceAllocationStatus2ID) : AddHandler mResourceAllocationStatus2.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationStatus2
        End Get
    End Property
    Private mResourceAllocationStatus2 As ResourceAllocationStatus2
    Private mResourceAllocationStatus2ID As Integer

    <DRANEVEXAttribute(PropertyType.Linked, "", 90, "Gruppe1", 12, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationGroup1 As ResourceAllocationGroup1
        Get
            If mResourceAllocationGroup1 Is Nothing Then
                mResourceAllocationGroup1 = New ResourceAllocationGroup1(mResourceAllocationGroup1ID) : AddHandler mResourceAllocationGroup1.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationGroup1
        End Get
    End Property
    Private mResourceAllocationGroup1 As ResourceAllocationGroup1
    Private mResourceAllocationGroup1ID As Integer

    <DRANEVEXAttribute(PropertyType.Linked, "", 90, "Gruppe2", 13, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationGroup2 As ResourceAllocationGroup2
        Get
            If mResourceAllocationGroup2 Is Nothing Then
                mResourceAllocationGroup2 = New ResourceAllocationGroup2(mResourceAllocationGroup2ID) : AddHandler mResourceAllocationGroup2.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationGroup2
        End Get
    End Property
    Private mResourceAllocationGroup2 As ResourceAllocationGroup2
    Private mResourceAllocationGroup2ID As Integer

    <ALTALIOAttribute(PropertyType.String, "", 100, "Info")>
    Public Property Info As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInfo, value) Then OnPropertyChange("Info")
        End Set
    End Property
    Private mInfo As String

    <ALTALIOAttribute(PropertyType.String, "g", 90, "Start")>
    Public Property StartDateTime As Nullable(Of DateTime)
        Get
            Return mStartDateTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If ChangeProperty(mStartDateTime, value) Then OnPropertyChange("StartDateTime")
        End Set
    End Property
    ''' <summary>
    ''' InitMe and ClearMe set this to Now, so a new booking starts at the moment it was created
    ''' unless the caller changes it.
    ''' </summary>
    Private mStartDateTime As Nullable(Of DateTime)

    <ALTALIOAttribute(PropertyType.String, "g", 90, "Stop")>
    Public Property StopDateTime As Nullable(Of DateTime)
        Get
            Return mStopDateTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If ChangeProperty(mStopDateTime, value) Then OnPropertyChange("StopDateTime")
        End Set
    End Property
    ''' <summary>
    ''' Nothing means open-ended. The overlap query in SaveMe treats a stored booking with no stop
    ''' as running on without end. It treats a booking being saved with no stop as overlapping every
    ''' stored booking that ends after its start or has no stop.
    ''' </summary>
    Private mStopDateTime As Nullable(Of DateTime)

    <ALTALIOAttribute(PropertyType.Linked, "", 100, "Prosjekt")>
    Public ReadOnly Property Project As Project
        Get
            If mProject Is Nothing Then
                mProject = New Project(mProjectID) : AddHandler mProject.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mProject
        End Get
    End Property
    Private mProject As Project
    Private mProjectID As Integer

    <ALTALIOAttribute(PropertyType.String, "g", 90, "Påminnelse")>
    Public Property ReminderDateTime As Nullable(Of DateTime)
        Get
            Return mReminderDateTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If ChangeProperty(mReminderDateTime, value) Then OnPropertyChange("ReminderDateTime")
        End Set
    End Property
    Private mReminderDateTime As Nullable(Of DateTime)

    <ALTALIOAttribute(PropertyType.String, "n", 90, "Antall")>
    Public Property Count As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mCount, value) Then OnPropertyChange("Count")
        End Set
    End Property
    ''' <summary>
    ''' Count is stored and loaded but plays no part in the capacity check, which counts rows rather
    ''' than summing this value.
    ''' </summary>
    Private mCount As Decimal

    ''' <summary>
    ''' This message is exposed through IDataErrorInfo.Error and appended to the warning SaveMe
    ''' throws; ValidateMe empties it when it finds no problem.
    ''' </summary>
    Private mError As String

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' ID 0 means a new booking. A nonzero ID that matches no row also falls back to an empty,
        ' initialised object instead of failing.
        If ID = 0 OrElse Not FetchMe(Nothing, "ResourceAllocationID=" & ID, True) Then MyBase.Init()
    End Sub
#End Region

#Region "Public/Protected Subs / Functions"

    Protected Overrides Sub DeleteMe()
        Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        sqlCmd.Parameters.AddWithValue("ResourceAllocationID", mID)
        sqlCmd.CommandText = "Delete from ResourceAllocations where ResourceAllocationID=@ResourceAllocationID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            sqlCmd.ExecuteNonQuery()
        Catch sex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, met here when other rows still
            ' reference this booking. It becomes a WarningException naming the ID and the
            ' referencing table, while any other SQL error is rethrown as it is.
            If sex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(sex.Message)))
            Else
                Throw 'Throw allways so that the orginal StackTrace is viewed
            End If
        Finally
            ' The connection is closed whether the delete succeeded or threw.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one row, either from a reader the caller passes in or from its own query. A caller
    ''' loading a list can share one reader across objects by passing CloseReader False. Filter is
    ''' appended as a raw where-clause. Returns False and closes the reader when no row is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlCmd.CommandText = "Select ResourceAllocationID, CustomerID, ResourceID, Description1, Description2, ResourceAllocationStatus1ID, ResourceAllocationStatus2ID, Info, StartDateTime, StopDateTime, ProjectID, ReminderDateTime, Description3, ResourceAllocationGroup1ID, ResourceAllocationGroup2ID, Count from ResourceAllocations"
            If Filter <> "" Then sqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon, so no separate close is
            ' needed on this path.
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim tIdChanged As Boolean = False
            ' tIdChanged records whether this row is a different booking from the one held, so
            ' OnIdChanged fires only then, and only after every field is loaded.
            If mID <> SqlReader.GetInt32(0) Then mID = SqlReader.GetInt32(0) : tIdChanged = True
            ' The ordinals follow the select list above, so adding a column means changing both
            ' together. Database nulls become 0, an empty string or Nothing.
            mCustomerID = ObjectBase.IsNull(SqlReader(1), 0)
            mResourceID = ObjectBase.IsNull(SqlReader(2), 0)
            mDescription1 = ObjectBase.IsNull(SqlReader(3), String.Empty)
            mDescription2 = ObjectBase.IsNull(SqlReader(4), String.Empty)
            mResourceAllocationStatus1ID = ObjectBase.IsNull(SqlReader(5), 0)
            mResourceAllocationStatus2ID = ObjectBase.IsNull(SqlReader(6), 0)
            mInfo = ObjectBase.IsNull(SqlReader(7), String.Empty)
            mStartDateTime = ObjectBase.IsNull(SqlReader(8), Nothing)
            mStopDateTime = ObjectBase.IsNull(SqlReader(9), Nothing)
            mProjectID = ObjectBase.IsNull(SqlReader(10), 0)
            mReminderDateTime = ObjectBase.IsNull(SqlReader(11), Nothing)
            mDescription3 = ObjectBase.IsNull(SqlReader(12), String.Empty)
            mResourceAllocationGroup1ID = ObjectBase.IsNull(SqlReader(13), 0)
            mResourceAllocationGroup2ID = ObjectBase.IsNull(SqlReader(14), 0)
            mCount = ObjectBase.IsNull(SqlReader(15), 0)
            If CloseReader Then SqlReader.Close()
            ' Linked objects that already exist are repointed to the loaded keys. Ones never read
            ' stay Nothing and will be built from these keys on first access.
            If mCustomer IsNot Nothing Then mCustomer.ID = mCustomerID
            If mResource IsNot Nothing Then mResource.ID = mResourceID
            If mResourceAllocationStatus1 IsNot Nothing Then mResourceAllocationStatus1.ID = mResourceAllocationStatus1ID
            If mResourceAllocationStatus2 IsNot Nothing Then mResourceAllocationStatus2.ID = mResourceAllocationStatus2ID
            If mProject IsNot Nothing Then mProject.ID = mProjectID
            If mResourceAllocationGroup1 IsNot Nothing Then mResourceAllocationGroup1.ID = mResourceAllocationGroup1ID
            If mResourceAllocationGroup2 IsNot Nothing Then mResourceAllocationGroup2.ID = mResourceAllocationGroup2ID
            ' State and the changed flag are reset after the fields are set, so loading never
            ' counts as an edit.
            SetObjectState(IObjectBase.ObjectStateEnum.State_Unchanged)
            SetIsChanged(False)
            ValidateMe()
            If tIdChanged Then OnIdChanged()
            ' An empty property name tells listeners that every property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim sqlCmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlCmd.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
            sqlCmd.Parameters.AddWithValue("ResourceID", IsNullIDDB(mResource, mResourceID))
            sqlCmd.Parameters.AddWithValue("Description1", mDescription1)
            sqlCmd.Parameters.AddWithValue("Description2", mDescription2)
            sqlCmd.Parameters.AddWithValue("ResourceAllocationStatus1ID", IsNullIDDB(mResourceAllocationStatus1, mResourceAllocationStatus1ID))
            sqlCmd.Parameters.AddWithValue("ResourceAllocationStatus2ID", IsNullIDDB(mResourceAllocationStatus2, mResourceAllocationStatus2ID))
            sqlCmd.Parameters.AddWithValue("Info", mInfo)
            sqlCmd.Parameters.AddWithValue("StartDateTime", ObjectBase.NothingToDBNull(mStartDateTime))
            sqlCmd.Parameters.AddWithValue("StopDateTime", ObjectBase.NothingToDBNull(mStopDateTime))
            sqlCmd.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
            sqlCmd.Parameters.AddWithValue("ReminderDateTime", ObjectBase.NothingToDBNull(mReminderDateTime))
            sqlCmd.Parameters.AddWithValue("Description3", mDescription3)
            sqlCmd.Parameters.AddWithValue("ResourceAllocationGroup1ID", IsNullIDDB(mResourceAllocationGroup1, mResourceAllocationGroup1ID))
            sqlCmd.Parameters.AddWithValue("ResourceAllocationGroup2ID", IsNullIDDB(mResourceAllocationGroup2, mResourceAllocationGroup2ID))
            sqlCmd.Parameters.AddWithValue("Count", mCount)
            ' The write and the count run in one transaction, so the count sees the new or changed
            ' row and the write can be undone if it breaks capacity.
            Dim Trans As SqlClient.SqlTransaction = SqlCon.BeginTransaction
            sqlCmd.Transaction = Trans
            If mID = 0 Then
                sqlCmd.CommandText = "Insert into ResourceAllocations (CustomerID, ResourceID, Description1, Description2, ResourceAllocationStatus1ID, ResourceAllocationStatus2ID, Info, StartDateTime, StopDateTime, ProjectID, ReminderDateTime, Description3, ResourceAllocationGroup1ID, ResourceAllocationGroup2ID, Count) output inserted.ResourceAllocationID Values (@CustomerID, @ResourceID, @Description1, @Description2, @ResourceAllocationStatus1ID, @ResourceAllocationStatus2ID, @Info, @StartDateTime, @StopDateTime, @ProjectID, @ReminderDateTime, @Description3, @ResourceAllocationGroup1ID, @ResourceAllocationGroup2ID, @Count)"
                ' The output clause returns the new key. It is held locally and copied into mID
                ' only after commit, so a rollback leaves the object still new.
                Dim ResourceAllocationId As Integer = sqlCmd.ExecuteScalar
                ' Counts bookings on the same resource whose interval meets the one being saved,
                ' including the row just inserted. Ends compare strictly, so back-to-back bookings
                ' do not clash: against a stored 10:00–12:00, a new 12:00–13:00 gives
                ' StopDateTime>@StartDateTime as 12>12, which is false. With Quantity 2 and two
                ' stored bookings overlapping the new one, the count is 3, and 3 > 2 rejects it.
                sqlCmd.CommandText = "select count(ResourceAllocationID) from resourceallocations where ResourceID=@ResourceID and (StartDateTime<@StopDateTime or @StopDateTime is null) and (StopDateTime>@StartDateTime or StopDateTime is null)"
                If sqlCmd.ExecuteScalar > Resource.Quantity Then
                    'Revert changes...
                    mID = 0
                    ' Rollback removes the inserted row. The connection is closed here because
                    ' throwing skips the close at the end of the method.
                    Trans.Rollback()
                    SqlCon.Close()
                    Throw New WarningException("Det er allerede en registrering fra " & mStartDateTime.ToString & " til " & mStopDateTime.ToString)
                End If
                Trans.Commit()
                ' Only after commit does the object take its database key and announce it, so
                ' listeners never see an ID for a row that was rolled back.
                ChangeProperty(mID, ResourceAllocationId)
                OnPropertyChange("ID")
                OnIdChanged()

            Else
                ' The ID parameter is used only by the update. The overlap query below ignores it,
                ' so the count includes this booking's own updated row.
                sqlCmd.Parameters.AddWithValue("ResourceAllocationID", mID)
                sqlCmd.CommandText = "Update ResourceAllocations set CustomerID=@CustomerID, ResourceID=@ResourceID, Description1=@Description1, Description2=@Description2, ResourceAllocationStatus1ID=@ResourceAllocationStatus1ID, ResourceAllocationStatus2ID=@ResourceAllocationStatus2ID, Info=@Info, StartDateTime=@StartDateTime, StopDateTime=@StopDateTime, ProjectID=@ProjectID, ReminderDateTime=@ReminderDateTime, Description3=@Description3, ResourceAllocationGroup1ID=@ResourceAllocationGroup1ID, ResourceAllocationGroup2ID=@ResourceAllocationGroup2ID, Count=@Count where ResourceAllocationID=@ResourceAllocationID"
                sqlCmd.ExecuteNonQuery()
                sqlCmd.CommandText = "select count(ResourceAllocationID) from resourceallocations where ResourceID=@ResourceID and (StartDateTime<@StopDateTime or @StopDateTime is null) and (StopDateTime>@StartDateTime or StopDateTime is null)"
                ' A rollback restores the stored row, while the object keeps the rejected values
                ' in memory for the caller to correct.
                If sqlCmd.ExecuteScalar > Resource.Quantity Then
                    'Revert changes...
                    Trans.Rollback()
                    SqlCon.Close()
                    Throw New WarningException("Kan ikke lagre med intervallet " & mStartDateTime.ToString & " - " & mStopDateTime.ToString & vbNewLine & "Det er allerede en allokering i dette intervallet")
                End If
                Trans.Commit()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Ressursallokeringen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' The only rule checked is that a resource is chosen, taken from the Resource object if it
    ''' exists and otherwise from mResourceID. IsValid follows from whether mError ended up empty.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If ObjectBase.ISNullID(mResource, mResourceID) = 0 Then mError = "Du må velge en ressurs du ønkser å allokere på"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' The object starts invalid, with a preset message, until ValidateMe runs. StartDateTime
    ''' defaults to the current time and StopDateTime stays Nothing.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "ResourceAllocationID"
        mDescription1 = String.Empty
        mDescription2 = String.Empty
        mDescription3 = String.Empty
        mStartDateTime = Now
        mInfo = String.Empty
        mError = "Beskrivelse kan ikke være blankt"
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Clears every linked object already created as well as every raw key, so no old object and no
    ''' old key survives into the next use.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mError = "Beskrivelse kan ikke være blankt"
        If mCustomer IsNot Nothing Then mCustomer.Clear()
        If mResource IsNot Nothing Then mResource.Clear()
        If mResourceAllocationStatus1 IsNot Nothing Then mResourceAllocationStatus1.Clear()
        If mResourceAllocationStatus2 IsNot Nothing Then mResourceAllocationStatus2.Clear()
        If mProject IsNot Nothing Then mProject.Clear()
        If mResourceAllocationGroup1 IsNot Nothing Then mResourceAllocationGroup1.Clear()
        If mResourceAllocationGroup2 IsNot Nothing Then mResourceAllocationGroup2.Clear()
        mCustomerID = 0
        mResourceID = 0
        mResourceAllocationStatus1ID = 0
        mResourceAllocationStatus2ID = 0
        mResourceAllocationGroup1ID = 0
        mResourceAllocationGroup2ID = 0
        mCount = 0
        mDescription1 = String.Empty
        mDescription2 = String.Empty
        mDescription3 = String.Empty
        mInfo = String.Empty
        mStartDateTime = Now
        mStopDateTime = Nothing
        mProjectID = 0
        mReminderDateTime = Nothing
        SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column errors are reported; all validation text comes through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shared handler for IdChanged on every linked object. A new linked ID can change validity
    ''' (through the resource) and is an edit that must be saved, so the state is marked changed and
    ''' all bindings are refreshed.
    ''' </summary>
    Protected Sub LinkedIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.State_Changed)
        OnPropertyChange(String.Empty)
    End Sub

    Public Overrides Function ToString() As String
        ' Reading Customer here builds it from mCustomerID if it does not exist yet.
        Return Customer.Name
    End Function

#End Region

End Class
