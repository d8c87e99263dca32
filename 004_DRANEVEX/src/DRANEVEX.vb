''' <summary><para>Die Allgemein Klassen beziehen sich auf Billetsalg hos ekstern leverandørs </para>
''' billetter og begivenheder </summary>
Public Class ExternalTickets


    ''' <summary><para>billetsalg</para>
    ''' Et arrangement</summary>
    <PELLANOR.ALTALIOClass("Name,StartTime,NumberOfAvailableTickets,NumberOfTickets", "Name", "Arrangement", "Arrangement")>
    Public Class Show
    ''' <summary>
    ''' The format string given here matches the one ToString uses, so the StartTime column and the
    ''' text form show the time the same way.
    ''' </summary>
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.String, "", 200, "Navn")> Public Property Name As String
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.String, "d.M.yyyy kl. HH:mm", 110, "Tidspunkt")> Public Property StartTime As DateTime
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.String, "", 70, "Billetter")> Public Property NumberOfTickets As Integer
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.String, "", 70, "Ledig")> Public Property NumberOfAvailableTickets As Integer
    Public Property ShowId As Integer

    ''' <summary>
    ''' Copies the five values as given, with no checks. Nothing here stops NumberOfAvailableTickets
    ''' from exceeding NumberOfTickets or from being negative.
    ''' </summary>
    Public Sub New(Name As String, Starttime As Date, NumberOfTickets As Integer, NumberOfAvailableTickets As Integer, ShowId As Integer)
        Me.Name = Name
        Me.StartTime = Starttime
        Me.NumberOfTickets = NumberOfTickets
        Me.NumberOfAvailableTickets = NumberOfAvailableTickets
        Me.ShowId = ShowId
    End Sub

    ''' <summary>
    ''' Builds the name, then the start time as day and month without leading zeros, a four-digit
    ''' year and a 24-hour time, then free over total tickets. For example, 12 free of 100 ends the
    ''' text with "(12/100)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name & " - " & Me.StartTime.ToString("d.M.yyyy kl. HH:mm") & " (" & Me.NumberOfAvailableTickets & "/" & NumberOfTickets & ")"
    End Function
End Class

    ''' <summary><para>Discounts</para>
    ''' </summary>
    Public Class Discount
        Implements ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Count is not set here, so it starts at 0 and no PropertyChanged event is raised during
        ''' construction.
        ''' </summary>
        Public Sub New(ByVal Id As Integer, ByVal Name As String, ByVal Discount As Decimal)
            mDiscount = Discount
            mName = Name
            mId = Id
        End Sub

        Private mId As Integer
        Private mName As String
        Private mDiscount As Decimal
        ''' <summary>
        ''' mCount is the only field with a public setter, which makes Count the only value that can
        ''' change after construction.
        ''' </summary>
        Private mCount As Integer

        Public ReadOnly Property Discount As Decimal
            Get
                Return mDiscount
            End Get
        End Property

        Public ReadOnly Property Id As Integer
            Get
                Return mId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public Property Count As Integer
            Get
                Return mCount
            End Get
            Set(ByVal value As Integer)
                ' The event fires only on a real change. Assigning the current value again raises
                ' nothing, so bound views are not refreshed needlessly.
                If value <> mCount Then
                    mCount = value
                    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Count"))
                End If
            End Set
        End Property
        Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class



End Class

''' <summary>
''' Holds one row of ExtDbPostingGroupDefaults, which pairs an external database id with a posting
''' group id. It loads, saves and deletes that row through the ObjectBase overrides.
''' </summary>
Public Class ExtDbPostingGroupDefault
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild

    ''' <summary>
    ''' Each reference is kept both as a raw id and as an object. The object field stays Nothing
    ''' until it is set or loaded lazily.
    ''' </summary>
    Private mExternalDatabaseId As Integer
    Private mExternalDatabase As ExternalDatabase
    Private mPostingGroupId As Integer
    Private mPostingGroup As DRANEVEX.PostingGroup

    ''' <summary>
    ''' This text is appended to the warning that SaveMe throws when the object is not valid.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Id As Integer)
        MyBase.Init()
        ' An id of zero or below leaves an empty, unfetched object. Id 5, for example, fetches
        ' with the filter "ExtDbPostingGroupDefaultId=5".
        If Id > 0 Then
            Fetch(MyBase.mSqlId & "=" & Id)
        End If
    End Sub

    ''' <summary>
    ''' Only records the parent and its ID and does not touch the database. Parent must not be
    ''' Nothing, because its ID is read here.
    ''' </summary>
    Public Sub New(ByVal Parent As ExternalDatabase)
        MyBase.Init()
        mExternalDatabase = Parent
        mExternalDatabaseId = Parent.ID
    End Sub


    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Object, "", 150, "Hovedgruppe")>
    Public ReadOnly Property PostingGroup As PostingGroup
        Get
            ' The group is created on first access from the current mPostingGroupId, and the
            ' handler is attached once at that point. A later change to the group's id then marks
            ' this object as changed.
            If mPostingGroup Is Nothing Then
                mPostingGroup = New PostingGroup(mPostingGroupId)
                AddHandler mPostingGroup.IdChanged, AddressOf mPosringGroup_IdChanged
            End If
            Return mPostingGroup
        End Get
    End Property

    Protected Overrides Sub ClearMe()

        ' mExternalDatabaseId is left as it is. The loaded group is cleared in place rather than
        ' dropped, so its IdChanged handler stays attached.
        mPostingGroupId = 0
        If mPostingGroup Is Nothing = False Then
            mPostingGroup.Clear()
        End If

    End Sub


    Protected Overrides Sub DeleteMe()
        Dim cmdSql As SqlClient.SqlCommand
        cmdSql = MyBase.SqlCon.CreateCommand
        cmdSql.Parameters.AddWithValue(mSqlId, mID)
        cmdSql.CommandText = "delete from ExtDbPostingGroupDefaults where " & mSqlId & "=@" & mSqlId
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Try
            cmdSql.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' that names the table that still refers to this row, and any other SQL error is
            ' rethrown unchanged.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Closes the connection on success and on failure.
            MyBase.SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        Dim ReturnValue As Boolean

        ' With no reader supplied, a new query is run. CommandBehavior.CloseConnection makes
        ' closing the reader also close the connection.
        If SqlReader Is Nothing Then
            Dim cmdSql As SqlClient.SqlCommand
            cmdSql = MyBase.SqlCon.CreateCommand

            cmdSql.CommandText = "Select ExtDbPostingGroupDefaultId, ExternalDatabaseId, PostingGroupId from ExtDbPostingGroupDefaults"
            ' filter is raw SQL appended after "where". An empty filter reads the whole table, and
            ' only the first row is taken.
            If filter <> "" Then cmdSql.CommandText &= " where " & filter
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = cmdSql.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader(0)
            ' NULL in either foreign key column becomes 0.
            If SqlReader.IsDBNull(1) Then
                mExternalDatabaseId = 0
            Else
                mExternalDatabaseId = SqlReader.GetInt32(1)
            End If
            If SqlReader.IsDBNull(2) Then
                mPostingGroupId = 0
            Else
                mPostingGroupId = SqlReader.GetInt32(2)
            End If
            ' Fill passes closeReader as False, so a caller can keep reading later rows from the
            ' same reader.
            If closeReader Then SqlReader.Close()
            ' The loaded group gets the new id instead of being replaced, which keeps its handler
            ' attached. If this raises IdChanged, the NotSaved marking is overwritten by the state
            ' calls that follow.
            If mPostingGroup Is Nothing = False Then
                mPostingGroup.Id = mPostingGroupId
            End If
            If mExternalDatabase Is Nothing = False Then
                Dim Dummy As Integer = mExternalDatabase.ID
                Dummy = mExternalDatabaseId
            End If
            MyBase.SetIsChanged(False)
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Exists)
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            ReturnValue = True
        Else
            ' When no row is found, the reader is closed whatever closeReader says, and False is
            ' returned.
            SqlReader.Close()
            ReturnValue = False
        End If

        Return ReturnValue

    End Function

    Protected Overrides Sub InitMe()
        ' mSqlId holds the key column name. It is used in the filter built by New(Id) and in
        ' DeleteMe.
        mSqlId = "ExtDbPostingGroupDefaultId"
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim cmdSql As SqlClient.SqlCommand
            cmdSql = MyBase.SqlCon.CreateCommand
            cmdSql.Parameters.AddWithValue("ExternalDatabaseId", IsNullIDDB(mExternalDatabase, mExternalDatabaseId))
            cmdSql.Parameters.AddWithValue("PostingGroupId", IsNullIDDB(mPostingGroup, mPostingGroupId))
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            ' An mID of 0 means the row is not stored yet. The insert returns the new identity
            ' value through its output clause, and that value becomes mID before OnIdChanged is
            ' raised.
            If mID = 0 Then
                cmdSql.CommandText = "Insert into ExtDbPostingGroupDefaults (ExternalDatabaseId, PostingGroupId) output inserted.ExtDbPostingGroupDefaultId Values (@ExternalDatabaseId, @PostingGroupId)"
                ChangeProperty(Of Integer)(mID, Convert.ToInt32(cmdSql.ExecuteScalar))
                MyBase.OnIdChanged()
            Else
                cmdSql.Parameters.AddWithValue("ExtDbPostingGroupDefaultId", mID)
                cmdSql.CommandText = "Update ExtDbPostingGroupDefaults set ExternalDatabaseId=@ExternalDatabaseId, PostingGroupId=@PostingGroupId where ExtDbPostingGroupDefaultId=@ExtDbPostingGroupDefaultId"
                cmdSql.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()

        Else
            ' Raised when the object is invalid. The message holds the class name, the Danish
            ' phrase "er ikke gyldig" and mError.
            Throw New ComponentModel.WarningException(GetClassName() & " er ikke gyldig" & vbNewLine & mError)
        End If


    End Sub

    Private Sub mPosringGroup_IdChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
        ' Any id change on the posting group marks this object as changed and not saved, and
        ' signals that all properties may have changed.
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.NotSaved)
        MyBase.OnPropertyChange(String.Empty)
    End Sub

    Public Function fill(ByRef Sqlreader As SqlClient.SqlDataReader, ByVal parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.Fill
        ' Loads the next row belonging to the parent. A parent with ID 7, for example, gives the
        ' filter "ExternalDatabaseId=7".
        Return MyBase.Fill(Sqlreader, "ExternalDatabaseId=" & parent.ID)
    End Function


End Class
