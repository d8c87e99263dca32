' Stores one row of ExtDbPostingGroupDefaults, which pairs an external database id with a posting
' group id. Its SQL work runs through the ObjectBase override hooks. InitMe names the key column,
' the fetch hook loads a row by position, and the save hook inserts the row while mID is 0 and
' updates it after that. The PostingGroup object is built lazily, and its IdChanged event marks
' this record as changed. As an IChild, the class is loaded for a parent external database by
' filtering on that database's id.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR

Public Class ExtDbPostingGroupDefault
    Inherits ObjectBase
    Implements IChild

    ''' <summary>
    ''' SaveMe passes both this id and mExternalDatabase to IsNullIDDB to build the saved value.
    ''' </summary>
    Private mExternalDatabaseId As Integer
    Private mExternalDatabase As ExternalDatabase
    Private mPostingGroupId As Integer
    Private mPostingGroup As PostingGroup
    Private mError As String


#Region " Constructors "
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal Id As Integer)
        Init()
        If Id > 0 Then
            ' mSqlId must already hold the key column name here. For example, Id 7 gives the
            ' filter "ExtDbPostingGroupDefaultId=7". An Id of 0 or less skips the fetch and leaves
            ' an empty record.
            Fetch(mSqlId & "=" & Id)
        End If
    End Sub

    Public Sub New(ByVal Parent As ExternalDatabase)
        Init()
        mExternalDatabase = Parent
        ' The parent object and its ID are both kept.
        mExternalDatabaseId = Parent.ID
    End Sub

#End Region

#Region " Public Properties "
    <ALTALIOAttribute(PropertyType.Object, "", 150, "Hovedgruppe")> _
    Public ReadOnly Property PostingGroup() As PostingGroup
        Get
            ' The object is created only while the field is Nothing, so the IdChanged handler is
            ' attached once per PostingGroup object.
            If mPostingGroup Is Nothing Then
                mPostingGroup = New PostingGroup(mPostingGroupId)
                AddHandler mPostingGroup.IdChanged, AddressOf mPosringGroup_IdChanged
            End If
            Return mPostingGroup
        End Get
    End Property


#End Region

#Region " Private Methods "
    Protected Overrides Sub ClearMe()
        ' The existing PostingGroup object is cleared rather than replaced, so its IdChanged
        ' handler stays attached.
        mPostingGroupId = 0
        If mPostingGroup IsNot Nothing Then
            mPostingGroup.Clear()
        End If

    End Sub

    Protected Overrides Sub DeleteMe()
        Dim Sqlcmd As SqlCommand
        Sqlcmd = SqlCon.CreateCommand
        Sqlcmd.Parameters.AddWithValue(mSqlId, mID)
        ' The key value goes in as a parameter. Only the column name is joined into the SQL text.
        Sqlcmd.CommandText = "delete from ExtDbPostingGroupDefaults where " & mSqlId & "=@" & mSqlId
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            Sqlcmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It is rethrown as a WarningException
            ' whose localized text names the id and the table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' The connection closes whether the delete succeeds or throws.
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Sqlcmd As SqlCommand
            Sqlcmd = SqlCon.CreateCommand
            Sqlcmd.CommandText = "Select ExtDbPostingGroupDefaultId, ExternalDatabaseId, PostingGroupId from ExtDbPostingGroupDefaults"

            ' The filter is raw SQL placed after "where". An empty filter selects the whole table,
            ' and only the first row is read.
            If filter <> "" Then
                Sqlcmd.CommandText &= " where " & filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' With CloseConnection, closing the reader also closes SqlCon.
            SqlReader = Sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = CType(SqlReader(0), Integer)
            If SqlReader.IsDBNull(1) Then
                ' Nothing for an Integer is 0, so a NULL column is stored as 0.
                mExternalDatabaseId = Nothing
            Else
                mExternalDatabaseId = SqlReader.GetInt32(1)
            End If
            If SqlReader.IsDBNull(2) Then
                mPostingGroupId = Nothing
            Else
                mPostingGroupId = SqlReader.GetInt32(2)
            End If
            ' When closeReader is False, the reader stays open for a caller that reads further
            ' rows.
            If closeReader = True Then
                SqlReader.Close()
            End If
            ' This runs before SetIsChanged(False). If updating the ID triggers the IdChanged
            ' handler, the changed flag that handler sets is cleared again.
            If mPostingGroup IsNot Nothing Then
                mPostingGroup.ID = mPostingGroupId
            End If
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Partial)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is found, the reader closes regardless of closeReader, and the fields
            ' keep their old values.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "ExtDbPostingGroupDefaultId"
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid record throws a WarningException built from the class name and mError.
        ' Nothing is written.
        If IsValid Then
            Dim Sqlcmd As SqlCommand
            Sqlcmd = SqlCon.CreateCommand
            Sqlcmd.Parameters.AddWithValue("ExternalDatabaseId", IsNullIDDB(mExternalDatabase, mExternalDatabaseId))
            Sqlcmd.Parameters.AddWithValue("PostingGroupId", IsNullIDDB(mPostingGroup, mPostingGroupId))
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            If mID = 0 Then
                Sqlcmd.CommandText = "Insert into ExtDbPostingGroupDefaults (ExternalDatabaseId, PostingGroupId) output inserted.ExtDbPostingGroupDefaultId Values (@ExternalDatabaseId, @PostingGroupId)"
                ' The output clause returns the new key, which is stored through ChangeProperty
                ' and then announced by OnIdChanged.
                ChangeProperty(mID, Convert.ToInt32(Sqlcmd.ExecuteScalar))
                OnIdChanged()
            Else
                Sqlcmd.Parameters.AddWithValue("ExtDbPostingGroupDefaultId", mID)
                Sqlcmd.CommandText = "Update ExtDbPostingGroupDefaults set ExternalDatabaseId=@ExternalDatabaseId, PostingGroupId=@PostingGroupId where ExtDbPostingGroupDefaultId=@ExtDbPostingGroupDefaultId"
                Sqlcmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException(GetClassName() & " er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Any id change on the loaded PostingGroup marks this record as Changed and raises a property
    ''' change with an empty name.
    ''' </summary>
    Private Sub mPosringGroup_IdChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub
#End Region

#Region " Public Methods "
    Public Overloads Function fill(ByRef Sqlreader As SqlDataReader, ByVal parent As IObjectBase) As Boolean Implements IChild.fill
        ' For example, a parent with ID 3 gives the filter "ExternalDatabaseId=3", which is handed
        ' to the Fill overload.
        Return Fill(Sqlreader, "ExternalDatabaseId=" & parent.ID)
    End Function

#End Region

End Class
