' Represents one main article group stored in the MainGroups table. It is loaded by ID or number
' through FetchMe, saved by SaveMe as an insert or an update, and removed by DeleteMe after its
' alternatives. Department and Alternatives are loaded lazily on first access. Their change events
' feed back into this object's changed state and validation. ValidateMe keeps mError and IsValid
' in step, and SaveMe refuses to write while the object is invalid.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR
<ALTALIOClass("ID,Name,PickingListPrinterType,MainGroupNo,Alternatives,Department", "Name", "Varegruppe1", "Varegrupper1")>
Public Class MainGroup
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

#Region "Shared things"

    ''' <summary>
    ''' Raised by every instance after a successful save, with the saved instance as sender, so
    ''' listeners can watch all groups without subscribing to each one.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

#End Region


#Region "Private variables"
    Private mMainGroupNo As Integer
    Private mName As String
    Private mPickingListPrinterType As MainGroupPickingListPrinterType
    ''' <summary>
    ''' Holds the department key until Department is first read, and is the value FetchMe refreshes
    ''' and SaveMe writes.
    ''' </summary>
    Private mDepartmentId As Integer
    Private mDepartment As Department
    Private mAlternatives As SmartList(Of ArticleGroupAlternative)
    ''' <summary>
    ''' Validation text built by ValidateMe; empty exactly when the object is valid.
    ''' </summary>
    Private mError As String
#End Region

#Region " Public properties "
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ID As Integer)
        ' The Integer is converted to Boolean, so any nonzero ID tries a load; when no row
        ' matches, or the ID is zero, the object is initialised as new.
        If ID Then
            If FetchMe(Nothing, "MainGroupID=" & ID, True) Then Return
        End If
        Init()
    End Sub

    Public Sub New(Name As String)
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields; the Department and Alternatives objects are not shared and
    ''' are loaded lazily again from the copied department ID. Validity is set directly instead of
    ''' through ValidateMe.
    ''' </summary>
    Public Sub New(Original As MainGroup)
        mSqlId = "MainGroupID"
        mError = String.Empty
        mIsValid = True
        mID = Original.mID
        mName = Original.mName
        mPickingListPrinterType = Original.mPickingListPrinterType
        mMainGroupNo = Original.mMainGroupNo
        mDepartmentId = Original.mDepartmentId
    End Sub

    <ALTALIO(PropertyType.Number, "", 60, "Varegr.1 nr")>
    Public Property MainGroupNo As Integer
        Get
            Return mMainGroupNo
        End Get
        Set(value As Integer)
            ' A nonzero number that matches an existing row turns this object into that row,
            ' replacing its ID and every field, and the setter returns. Only when no row matches
            ' is the number stored, unless DenyCreate forbids creating one.
            If mMainGroupNo <> value Then
                If value Then
                    If FetchMe(Nothing, "MainGroupNo=" & value, True) Then Return
                End If
                If value AndAlso DenyCreate Then Throw New WarningException(GetClassName() & " ikke funnet")
                ChangeProperty(mMainGroupNo, value)
                OnPropertyChange("MainGroupNo")
            End If
        End Set
    End Property


    <ALTALIO(PropertyType.Text, "", 100, "Varegr.1 navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' ChangeProperty reports whether the value differed, so notification and revalidation
            ' happen only on a real change.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.Text, "", 100, "Plukklisteskriver")>
    Public Property PickingListPrinterType As MainGroupPickingListPrinterType
        Get
            Return mPickingListPrinterType
        End Get
        Set(value As MainGroupPickingListPrinterType)
            If ChangeProperty(mPickingListPrinterType, value) Then OnPropertyChange("PickingListPrinterType")
        End Set
    End Property

    <ALTALIO(PropertyType.Obj, "", 100, "Avdeling")>
    Public ReadOnly Property Department As Department
        Get
            ' The handler is attached only when the object is first fetched from the cache, so it
            ' is never added twice.
            If mDepartment Is Nothing Then
                mDepartment = Cache(Of Department).GetID(mDepartmentId)
                AddHandler mDepartment.IdChanged, AddressOf DepartmentChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIO(PropertyType.List, "", 100, "Alternativer", False, True, True)>
    Public ReadOnly Property Alternatives As SmartList(Of ArticleGroupAlternative)
        Get
            If mAlternatives Is Nothing Then
                mAlternatives = New SmartList(Of ArticleGroupAlternative)(Me)
                AddHandler mAlternatives.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mAlternatives.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mAlternatives
        End Get
    End Property


    Protected Sub DepartmentChanged(ByVal Sender As Object, ByVal e As IdChangedEventArgs)
        ' Any change of the department's ID marks this group as changed so it will be saved.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub


    Protected Sub ListIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' Only a switch to changed is passed on; a list going back to unchanged does not clear
        ' this object's changed flag.
        If e.NewState Then
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        End If
    End Sub
    Protected Sub ListIsValidChanged(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
#End Region

#Region "Protected and friend functions"
    Protected Overrides Sub DeleteMe()
        ' Alternatives are marked deleted and accepted before the group row is removed, so they go
        ' first. Reading the property here creates the list if it was not loaded yet.
        Alternatives.MarkItemsDeleted()
        Alternatives.AcceptChanges()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCommand As SqlCommand = SqlCon.CreateCommand
        SqlCommand.Parameters.AddWithValue("MainGroupID", mID)
        SqlCommand.CommandText = "delete from MainGroups where MainGroupID=@MainGroupID"
        Try
            SqlCommand.ExecuteNonQuery()
        Catch ex As SqlException
            ' 547 is SQL Server's constraint-violation error, turned into a warning that names the
            ' group and the referencing table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        ' A reader passed in by the caller is used as is, so a batch can be read row by row.
        ' Otherwise a query is built with the filter appended and opened with CloseConnection, so
        ' closing the reader also closes SqlCon.
        If SqlReader Is Nothing Then
            Dim SqlCommand = SqlCon.CreateCommand
            SqlCommand.CommandText = "Select MainGroupID, Name, PickingListPrinterType, MainGroupNo, DepartmentId from MainGroups"
            If Filter <> "" Then SqlCommand.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim oldID As Integer = mID
            mID = SqlReader(0)
            mName = IsNull(SqlReader(1), String.Empty)
            mPickingListPrinterType = CType(IsNull(SqlReader(2), MainGroupPickingListPrinterType.NoPrint), MainGroupPickingListPrinterType)
            mMainGroupNo = IsNull(SqlReader(3), 0)
            mDepartmentId = IsNull(SqlReader(4), 0)
            ' With CloseReader False the reader stays open for the caller's next row.
            If CloseReader Then SqlReader.Close()
            ' Objects that are already loaded are refreshed in place rather than replaced, so
            ' existing event handlers stay attached.
            If mDepartment IsNot Nothing Then
                mDepartment.ID = mDepartmentId
            End If
            If mAlternatives IsNot Nothing Then
                mAlternatives.Fill(Me)
            End If
            ' State is set to Normal and IsChanged cleared after validation, so a fresh load
            ' counts as unchanged. IdChanged fires only when the row differs from the one held
            ' before.
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            ValidateMe()
            SetIsChanged(False)
            If mID <> oldID Then OnIdChanged()
            ' An empty property name signals that every property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' Runs when no row was found; the reader is closed even when the caller supplied it.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' Uses its own connection rather than the shared SqlCon.
            Using SqlCon = New SqlConnection(Database.CurrentDatabase)
                Using SqlComm = New SqlCommand("Update MainGroups set Name=@Name, PickingListPrinterType=@PickingListPrinterType, MainGroupNo=@MainGroupNo, DepartmentId=@DepartmentId where MainGroupID=@MainGroupID", SqlCon)
                    SqlComm.Parameters.AddWithValue("Name", mName).Size = 50
                    SqlComm.Parameters.AddWithValue("PickingListPrinterType", mPickingListPrinterType)
                    SqlComm.Parameters.AddWithValue("MainGroupNo", mMainGroupNo)
                    SqlComm.Parameters.AddWithValue("DepartmentId", IsNullIDDB(mDepartment, mDepartmentId))
                    SqlCon.Open()
                    ' A zero ID means the row does not exist yet. The same parameters are reused,
                    ' the command text is swapped for an insert, and the new key comes back
                    ' through the output clause.
                    If mID = 0 Then
                        SqlComm.CommandText = "Insert into MainGroups (Name, PickingListPrinterType, MainGroupNo, DepartmentId) output inserted.MainGroupId Values (@Name, @PickingListPrinterType, @MainGroupNo, @DepartmentId)"
                        mID = SqlComm.ExecuteScalar
                    Else
                        SqlComm.Parameters.AddWithValue("MainGroupID", mID)
                        SqlComm.ExecuteNonQuery()
                    End If
                End Using
            End Using

            If mAlternatives IsNot Nothing Then
                mAlternatives.AcceptChanges()
            End If

            ' Listeners of a new object learn its database ID only here, after the insert.
            If ObjectState = IObjectBase.ObjectStateEnum.[New] Then
                OnPropertyChange("ID")
                OnIdChanged()
            End If
        Else
            Throw New WarningException("Varegruppe er ikke gyldig" & vbNewLine & mError)
        End If
        ' Exceptions thrown by SharedSaved subscribers are caught here, so they never fail the
        ' save.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Example: a blank name plus an invalid alternative gives two lines of text. With only the
        ' alternative error, the text starts with a line break.
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        If mAlternatives IsNot Nothing AndAlso mAlternatives.IsValid = False Then
            mError &= vbNewLine & "Et varealternativ har en feil. "
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "MainGroupID"
        mName = String.Empty
        mPickingListPrinterType = MainGroupPickingListPrinterType.NoPrint
        ' A new object starts with an empty name, so it is set up as invalid with the matching
        ' message without running ValidateMe.
        mIsValid = False
        mError = "Navn kan ikke være blankt"
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mMainGroupNo = 0
        mDepartmentId = 0
        ' Loaded child objects are cleared rather than dropped, so their handlers on this object
        ' remain.
        If mAlternatives IsNot Nothing Then mAlternatives.Clear()
        If mDepartment IsNot Nothing Then mDepartment.Clear()
        mPickingListPrinterType = MainGroupPickingListPrinterType.NoPrint
        ValidateMe()
    End Sub
#End Region

#Region " Implements "

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Per-column errors are not reported; only the whole-object Error text is.
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Sorts groups by name; the argument must be a MainGroup or the cast fails.
        Return mName.CompareTo(CType(obj, MainGroup).mName)
    End Function
#End Region

#Region "Overrides"
    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region

End Class
