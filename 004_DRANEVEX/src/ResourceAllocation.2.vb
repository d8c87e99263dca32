' Maps one row of the ResourceAllocations table to an editable business object that can be loaded,
' saved, deleted, reset and validated. FetchMe fills the private fields by column position and
' pushes linked IDs into any link objects already created. The read-only link properties build
' those objects lazily from the stored IDs and subscribe LinkedIDChanged, so retargeting a link
' revalidates and dirties this object. SaveMe inserts or updates inside one transaction, then
' counts overlapping allocations for the same resource and rolls back when there are too many.
' ValidateMe keeps mError and the valid flag in step, and IDataErrorInfo exposes that single
' message.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClass("ID,Project.Name,Customer.Name,Description1,StartDateTime", "ID")>
Public Class ResourceAllocation
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "Properties"
    ''' <summary>
    ''' Created only on first access to Customer. Until then, mCustomerID alone carries the link,
    ''' and SaveMe and ClearMe both handle the object being absent.
    ''' </summary>
    Private mCustomer As Customer
    Private mCustomerID As Integer
    <ALTALIOAttribute(PropertyType.Link, "", 100, "Kunde")>
    Public ReadOnly Property Customer() As Customer
        Get
            ' Lazy creation from the stored ID. The handler makes a later ID change on the linked
            ' object revalidate and dirty this allocation through LinkedIDChanged. The same
            ' pattern is repeated for every link property below.
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID)
                AddHandler mCustomer.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mCustomer
        End Get
    End Property
    Private mResource As Resource
    Private mResourceID As Integer
    <ALTALIOAttribute(PropertyType.Link, "", 80, "Ressurs")>
    Public ReadOnly Property Resource() As Resource
        Get
            If mResource Is Nothing Then
                mResource = New Resource(mResourceID)
                AddHandler mResource.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResource
        End Get
    End Property
    Private mDescription1 As String
    ''' <summary>
    ''' This property and the other two description properties raise a change notification only when
    ''' ChangeProperty reports that the value actually changed.
    ''' </summary>
    <DRANEVEXAttribute(PropertyType.Str, "", 100, "Beskrivelse1", 7, "ResourceAllocation")>
    Public Property Description1() As String
        Get
            Return mDescription1
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription1, value) Then
                ' Revalidates on this edit, although the current ValidateMe rule depends only on
                ' the resource link.
                ValidateMe()
                OnPropertyChange("Description1")
            End If
        End Set
    End Property
    Private mDescription2 As String
    <DRANEVEXAttribute(PropertyType.Str, "", 100, "Beskrivelse2", 8, "ResourceAllocation")>
    Public Property Description2() As String
        Get
            Return mDescription2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription2, value) Then
                OnPropertyChange("Description2")
            End If
        End Set
    End Property
    Private mDescription3 As String
    <DRANEVEXAttribute(PropertyType.Str, "", 100, "Beskrivelse3", 9, "ResourceAllocation")>
    Public Property Description3() As String
        Get
            Return mDescription3
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription3, value) Then
                OnPropertyChange("Description3")
            End If
        End Set
    End Property
    Private mResourceAllocationStatus1 As ResourceAllocationStatus1
    Private mResourceAllocationStatus1ID As Integer
    <DRANEVEXAttribute(PropertyType.Link, "", 90, "Status1", 10, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationStatus1() As ResourceAllocationStatus1
        Get
            If mResourceAllocationStatus1 Is Nothing Then
                mResourceAllocationStatus1 = New ResourceAllocationStatus1(mResourceAllocationStatus1ID)
                AddHandler mResourceAllocationStatus1.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationStatus1
        End Get
    End Property
    Private mResourceAllocationStatus2 As ResourceAllocationStatus2
    Private mResourceAllocationStatus2ID As Integer
    <DRANEVEXAttribute(PropertyType.Link, "", 90, "Status2", 11, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationStatus2() As ResourceAllocationStatus2
        Get
            If mResourceAllocationStatus2 Is Nothing Then
                mResourceAllocationStatus2 = New ResourceAllocationStatus2(mResourceAllocationStatus2ID)
                AddHandler mResourceAllocationStatus2.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationStatus2
        End Get
    End Property
    Private mResourceAllocationGroup1 As ResourceAllocationGroup1
    Private mResourceAllocationGroup1ID As Integer
    <DRANEVEXAttribute(PropertyType.Link, "", 90, "Gruppe1", 12, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationGroup1() As ResourceAllocationGroup1
        Get
            If mResourceAllocationGroup1 Is Nothing Then
                mResourceAllocationGroup1 = New ResourceAllocationGroup1(mResourceAllocationGroup1ID)
                AddHandler mResourceAllocationGroup1.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationGroup1
        End Get
    End Property
    Private mResourceAllocationGroup2 As ResourceAllocationGroup2
    Private mResourceAllocationGroup2ID As Integer
    <DRANEVEXAttribute(PropertyType.Link, "", 90, "Gruppe2", 13, "ResourceAllocation")>
    Public ReadOnly Property ResourceAllocationGroup2() As ResourceAllocationGroup2
        Get
            If mResourceAllocationGroup2 Is Nothing Then
                mResourceAllocationGroup2 = New ResourceAllocationGroup2(mResourceAllocationGroup2ID)
                AddHandler mResourceAllocationGroup2.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mResourceAllocationGroup2
        End Get
    End Property
    Private mInfo As String
    <ALTALIOAttribute(PropertyType.Str, "", 100, "Info")>
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A Nothing start or stop is stored as database NULL by SaveMe. A NULL stop is treated as
    ''' open-ended by the overlap checks.
    ''' </summary>
    Private mStartDateTime As Nullable(Of Date)
    <ALTALIOAttribute(PropertyType.Str, "g", 90, "Start")>
    Public Property StartDateTime() As Nullable(Of Date)
        Get
            Return mStartDateTime
        End Get
        Set(ByVal value As Nullable(Of Date))
            If ChangeProperty(mStartDateTime, value) Then
                OnPropertyChange("StartDateTime")
            End If
        End Set
    End Property
    Private mStopDateTime As Nullable(Of Date)
    <ALTALIOAttribute(PropertyType.Str, "g", 90, "Stop")>
    Public Property StopDateTime() As Nullable(Of Date)
        Get
            Return mStopDateTime
        End Get
        Set(ByVal value As Nullable(Of Date))
            If ChangeProperty(mStopDateTime, value) Then
                OnPropertyChange("StopDateTime")
            End If
        End Set
    End Property
    Private mProject As Project
    Private mProjectID As Integer
    <ALTALIOAttribute(PropertyType.Link, "", 100, "Prosjekt")>
    Public ReadOnly Property Project() As Project
        Get
            If mProject Is Nothing Then
                mProject = New Project(mProjectID)
                AddHandler mProject.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mProject
        End Get
    End Property
    Private mReminderDateTime As Nullable(Of Date)
    <ALTALIOAttribute(PropertyType.Str, "g", 90, "Påminnelse")>
    Public Property ReminderDateTime() As Nullable(Of Date)
        Get
            Return mReminderDateTime
        End Get
        Set(ByVal value As Nullable(Of Date))
            If ChangeProperty(mReminderDateTime, value) Then
                OnPropertyChange("ReminderDateTime")
            End If
        End Set
    End Property
    Private mCount As Decimal
    <ALTALIOAttribute(PropertyType.Str, "n", 90, "Antall")>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mCount, value) Then
                OnPropertyChange("Count")
            End If
        End Set
    End Property
    Private mError As String

#End Region
#Region "Constructors"
    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' A non-zero ID converts to True. ID 0, or an ID with no matching row, falls through to
        ' the base initialisation used for a new object.
        If ID Then
            ' When FetchMe finds the row, the object is fully loaded and the blank initialisation
            ' is skipped.
            If FetchMe(Nothing, "ResourceAllocationID=" & ID, True) Then Return
        End If
        MyBase.Init()
    End Sub
#End Region
#Region " BO Methods "
    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ResourceAllocationID", mID)
        SqlCmd.CommandText = "Delete from ResourceAllocations where ResourceAllocationID=@ResourceAllocationID"
        ' The connection is opened only if closed, and the Finally block closes it whatever the
        ' outcome.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint violation, here a row in another table still
            ' referencing this allocation. It is turned into a WarningException that names that
            ' table. Every other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads one row either from a reader the caller already holds, or from a new query built from
    ''' Filter when SqlReader is Nothing. With CloseReader False, the caller can keep reading
    ''' further rows from the same reader. When no row is left, the reader is closed regardless of
    ''' CloseReader and False is returned.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim ReFetched As Boolean = False

        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ResourceAllocationID, CustomerID, ResourceID, Description1, Description2, ResourceAllocationStatus1ID, ResourceAllocationStatus2ID, Info, StartDateTime, StopDateTime, ProjectID, ReminderDateTime, Description3, ResourceAllocationGroup1ID, ResourceAllocationGroup2ID, Count from ResourceAllocations"
            ' Filter is appended verbatim after "where". The constructor passes
            ' "ResourceAllocationID=" followed by the ID.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close the connection that was opened
            ' here.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' ReFetched records whether this load moved the object to a different row, so that
            ' IdChanged is raised only in that case.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                ReFetched = True
            End If
            ' Fields are read by ordinal, so these indexes must follow the column order of the
            ' select list above. NULL columns fall back to the defaults given to IsNull: 0, an
            ' empty string or Nothing.
            mCustomerID = IsNull(SqlReader(1), 0)
            mResourceID = IsNull(SqlReader(2), 0)
            mDescription1 = IsNull(SqlReader(3), String.Empty)
            mDescription2 = IsNull(SqlReader(4), String.Empty)
            mResourceAllocationStatus1ID = IsNull(SqlReader(5), 0)
            mResourceAllocationStatus2ID = IsNull(SqlReader(6), 0)
            mInfo = IsNull(SqlReader(7), String.Empty)
            mStartDateTime = IsNull(SqlReader(8), Nothing)
            mStopDateTime = IsNull(SqlReader(9), Nothing)
            mProjectID = IsNull(SqlReader(10), 0)
            mReminderDateTime = IsNull(SqlReader(11), Nothing)
            mDescription3 = IsNull(SqlReader(12), String.Empty)
            mResourceAllocationGroup1ID = IsNull(SqlReader(13), 0)
            mResourceAllocationGroup2ID = IsNull(SqlReader(14), 0)
            mCount = IsNull(SqlReader(15), 0)
            If CloseReader Then SqlReader.Close()
            ' Link objects that already exist are retargeted to the freshly read IDs. Links never
            ' accessed stay Nothing and pick up the ID when first read.
            If mCustomer IsNot Nothing Then mCustomer.ID = mCustomerID
            If mResource IsNot Nothing Then mResource.ID = mResourceID
            If mResourceAllocationStatus1 IsNot Nothing Then mResourceAllocationStatus1.ID = mResourceAllocationStatus1ID
            If mResourceAllocationStatus2 IsNot Nothing Then mResourceAllocationStatus2.ID = mResourceAllocationStatus2ID
            If mProject IsNot Nothing Then mProject.ID = mProjectID
            If mResourceAllocationGroup1 IsNot Nothing Then mResourceAllocationGroup1.ID = mResourceAllocationGroup1ID
            If mResourceAllocationGroup2 IsNot Nothing Then mResourceAllocationGroup2.ID = mResourceAllocationGroup2ID
            ' Resetting state comes after the link IDs are pushed. If those assignments raise
            ' IdChanged, LinkedIDChanged would otherwise leave a just-loaded object marked dirty.
            SetObjectState(IObjectBase.ObjectStateEnum.NotChanged)
            SetIsChanged(False)
            ValidateMe()
            If ReFetched Then OnIdChanged()
            ' An empty property name is used here and in LinkedIDChanged to announce that any
            ' property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overloads Overrides Sub SaveMe()
        ' An invalid object is never written. The message carries the current mError text from
        ' ValidateMe.
        If Not IsValid Then Throw New WarningException("Ressursallokeringen er ikke gyldig" & vbCrLf & mError)

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        ' Parameters are added once and shared by the insert or update and by the overlap query
        ' that follows. That is why the query can reuse @ResourceID, @StartDateTime and
        ' @StopDateTime.
        SqlCmd.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
        SqlCmd.Parameters.AddWithValue("ResourceID", IsNullIDDB(mResource, mResourceID))
        SqlCmd.Parameters.AddWithValue("Description1", mDescription1)
        SqlCmd.Parameters.AddWithValue("Description2", mDescription2)
        SqlCmd.Parameters.AddWithValue("ResourceAllocationStatus1ID", IsNullIDDB(mResourceAllocationStatus1, mResourceAllocationStatus1ID))
        SqlCmd.Parameters.AddWithValue("ResourceAllocationStatus2ID", IsNullIDDB(mResourceAllocationStatus2, mResourceAllocationStatus2ID))
        SqlCmd.Parameters.AddWithValue("Info", mInfo)
        SqlCmd.Parameters.AddWithValue("StartDateTime", NothingToDBNull(mStartDateTime))
        SqlCmd.Parameters.AddWithValue("StopDateTime", NothingToDBNull(mStopDateTime))
        SqlCmd.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
        SqlCmd.Parameters.AddWithValue("ReminderDateTime", NothingToDBNull(mReminderDateTime))
        SqlCmd.Parameters.AddWithValue("Description3", mDescription3)
        SqlCmd.Parameters.AddWithValue("ResourceAllocationGroup1ID", IsNullIDDB(mResourceAllocationGroup1, mResourceAllocationGroup1ID))
        SqlCmd.Parameters.AddWithValue("ResourceAllocationGroup2ID", IsNullIDDB(mResourceAllocationGroup2, mResourceAllocationGroup2ID))
        SqlCmd.Parameters.AddWithValue("Count", mCount)
        ' The write and the overlap count run in one transaction, so the new or changed row is
        ' visible to the count and can be undone if the check fails.
        Dim SqlTrans = SqlCon.BeginTransaction
        SqlCmd.Transaction = SqlTrans
        If mID = 0 Then
            SqlCmd.CommandText = "Insert into ResourceAllocations (CustomerID, ResourceID, Description1, Description2, ResourceAllocationStatus1ID, ResourceAllocationStatus2ID, Info, StartDateTime, StopDateTime, ProjectID, ReminderDateTime, Description3, ResourceAllocationGroup1ID, ResourceAllocationGroup2ID, Count) output inserted.ResourceAllocationID Values (@CustomerID, @ResourceID, @Description1, @Description2, @ResourceAllocationStatus1ID, @ResourceAllocationStatus2ID, @Info, @StartDateTime, @StopDateTime, @ProjectID, @ReminderDateTime, @Description3, @ResourceAllocationGroup1ID, @ResourceAllocationGroup2ID, @Count)"
            ' The OUTPUT clause makes ExecuteScalar return the new row's ResourceAllocationID. mID
            ' is only set to it after the commit.
            Dim newID As Integer = SqlCmd.ExecuteScalar
            ' Validate resource
            SqlCmd.CommandText = "select count(ResourceAllocationID) from resourceallocations where ResourceID=@ResourceID and (StartDateTime<@StopDateTime or @StopDateTime is null) and (StopDateTime>@StartDateTime or StopDateTime is null)"
            ' The count includes the row just inserted. Two intervals overlap when each starts
            ' before the other stops, so touching intervals such as 08–10 and 10–12 do not count.
            ' Example: Resource.Quantity is 1 and an existing 08:00–12:00 row is compared with a
            ' new 10:00–14:00 row. Since 08<14 and 12>10 the rows overlap, the count is 2, 2 > 1,
            ' and the insert is rolled back. Reading Resource here creates the linked Resource
            ' object if it was not yet loaded.
            If SqlCmd.ExecuteScalar > Resource.Quantity Then
                mID = 0
                SqlTrans.Rollback()
                SqlCon.Close()
                Throw New WarningException("Det er allerede en registrering fra " & mStartDateTime.ToString & " til " & mStopDateTime.ToString)
            End If
            SqlTrans.Commit()
            ' ChangeProperty, OnPropertyChange and OnIdChanged together publish the new ID to
            ' listeners only after the row is committed.
            ChangeProperty(mID, newID)
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            ' The key parameter is needed only by the update's where clause, so it is added in
            ' this branch alone.
            SqlCmd.Parameters.AddWithValue("ResourceAllocationID", mID)
            SqlCmd.CommandText = "Update ResourceAllocations set CustomerID=@CustomerID, ResourceID=@ResourceID, Description1=@Description1, Description2=@Description2, ResourceAllocationStatus1ID=@ResourceAllocationStatus1ID, ResourceAllocationStatus2ID=@ResourceAllocationStatus2ID, Info=@Info, StartDateTime=@StartDateTime, StopDateTime=@StopDateTime, ProjectID=@ProjectID, ReminderDateTime=@ReminderDateTime, Description3=@Description3, ResourceAllocationGroup1ID=@ResourceAllocationGroup1ID, ResourceAllocationGroup2ID=@ResourceAllocationGroup2ID, Count=@Count where ResourceAllocationID=@ResourceAllocationID"
            SqlCmd.ExecuteNonQuery()
            ' Validate resource
            SqlCmd.CommandText = "select count(ResourceAllocationID) from resourceallocations where ResourceID=@ResourceID and StartDateTime<@StopDateTime and (StopDateTime>@StartDateTime or StopDateTime is null)"
            ' The updated row matches its own interval and counts once. Any other overlapping
            ' allocation for the same resource pushes the count past 1 and rolls the update back.
            If SqlCmd.ExecuteScalar > 1 Then
                SqlTrans.Rollback()
                SqlCon.Close()
                Throw New WarningException("Kan ikke lagre med intervallet " & mStartDateTime.ToString & " - " & mStopDateTime.ToString & vbCrLf & "Det er allerede en allokering i dette intervallet")
            End If
            SqlTrans.Commit()
        End If
        SqlCon.Close()
    End Sub

    ''' <summary>
    ''' The only rule checked is that a resource is chosen, using the link object when it exists or
    ''' else the stored ID. mError is cleared first, so the valid flag simply follows whether any
    ''' message was set.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If ISNullID(mResource, mResourceID) = 0 Then
            mError = "Du må velge en ressurs du ønkser å allokere på"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    'Sets the Init values for a new object
    Protected Overrides Sub InitMe()
        mSqlId = "ResourceAllocationID"
        mDescription1 = String.Empty
        mDescription2 = String.Empty
        mDescription3 = String.Empty
        ' A new allocation starts at the current time with no stop time, reminder or links.
        mStartDateTime = Now
        mInfo = String.Empty
        ' A non-empty error with mIsValid False keeps a freshly initialised object invalid until
        ' ValidateMe runs.
        mError = "Beskrivelse kan ikke være blankt"
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Blanks the link objects in place rather than dropping them, so their IdChanged subscriptions
    ''' stay attached. It then zeroes every stored ID and field and marks the object invalid.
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
        ' Nothing for a Decimal is 0.
        mCount = Nothing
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
#End Region
#Region "Validate"
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for every column, so per-field errors are never reported. Only the
    ''' whole-object message from Error is available.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region
#Region "Behaviours"

    ''' <summary>
    ''' Handler attached to every lazily created link object. A retargeted link triggers
    ''' revalidation, since the resource link drives validity, and marks the allocation as changed
    ''' so it will be saved.
    ''' </summary>
    Protected Sub LinkedIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.DirtyMe)
        OnPropertyChange(String.Empty)
    End Sub

    Public Overrides Function ToString() As String
        ' Reading Customer here creates the linked Customer object if it has not been accessed
        ' yet.
        Return Customer.Name
    End Function
#End Region
End Class
