' Maps one first-level web article group to a row of the WebArticleGroup1s table and back, on top
' of the ObjectBase lifecycle. The ID constructor calls FetchMe, which fills the fields from a
' reader and marks the object Old and unchanged, while the property setters report edits through
' ChangeProperty and OnPropertyChange. SaveMe inserts when the ID is 0 and updates otherwise, then
' raises the shared SharedSaved event. ValidateMe keeps IsValid and the IDataErrorInfo text in
' step with the name, and DeleteMe turns a SQL Server constraint violation into a
' WarningException.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel
<ALTALIOClass("ID,Name,SortOrder", "Name", "WEBgruppe1", "WEBgrupper1")> _
Public Class WebArticleGroup1
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable
    Private mDescription As String
    Private mName As String
    Private mSortOrder As Integer

    ''' <summary>
    ''' Shared, so one handler hears the saves of every WebArticleGroup1 instance rather than of a
    ''' single object.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    ''' <summary>
    ''' Latest ValidateMe message, empty when valid; returned by Error and appended to the exception
    ''' SaveMe throws for an invalid group.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' For ID 0, OrElse skips the query entirely; an unknown ID makes FetchMe return False.
        ' Either way the object falls back to a fresh empty state. Nothing as reader makes FetchMe
        ' run its own query, and True closes the reader after the single row.
        If ID = 0 OrElse Not FetchMe(Nothing, "WebArticleGroup1ID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Set through the property so the change is tracked and the name is validated.
        Me.Name = Name
    End Sub


    <ALTALIOAttribute(PropertyType.OptionalProperty, "", 100, "Webgr.1 navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Validation reruns only when ChangeProperty reports a change; the name is the only
            ' validated field.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.OptionalProperty, "", 100, "Beskrivelse")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.OptionalProperty, "", 70, "Sorter.")> _
    Public Property SortOrder() As Integer
        Get
            Return mSortOrder
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSortOrder, value) Then
                OnPropertyChange("SortOrder")
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        Dim cmd As SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("WebArticleGroup1ID", mID)
        cmd.CommandText = "Delete from WebArticleGroup1s where WebArticleGroup1ID=@WebArticleGroup1ID"

        ' An already open connection is reused; the Finally closes it whether the delete succeeds
        ' or fails.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-violation number, raised when other rows still
            ' reference this group. It becomes a WarningException naming the group and the table
            ' taken from the error text; any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException( _
                      String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, _
                                    mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If

        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one row, either from a reader the caller passes in to walk a result set, or from its
    ''' own query with the optional Filter appended as a where clause. With no row left it closes
    ''' the reader and returns False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim Cmd As SqlCommand
        Dim IDChanged As Boolean
        If SqlReader Is Nothing Then
            Cmd = SqlCon.CreateCommand
            Cmd.CommandText = "Select WebArticleGroup1ID, Name, Description, SortOrder from WebArticleGroup1s"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' IDChanged is set only on a real change: reloading row 7 into an object already
            ' holding 7 raises no OnIdChanged, loading row 7 into one holding 3 does.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            mDescription = IsNull(SqlReader(2), String.Empty)
            ' Read with GetInt32 and no null check, unlike the two text columns.
            mSortOrder = SqlReader.GetInt32(3)
            If CloseReader Then SqlReader.Close()
            ' State and the change flag are reset before validation and the notifications run.
            SetObjectState(IObjectBase.ObjectStateEnum.Old)
            SetIsChanged(False)
            ValidateMe()
            If IDChanged Then OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' An invalid group never reaches the database.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Description", mDescription)
            cmd.Parameters.AddWithValue("SortOrder", mSortOrder)

            ' ID 0 means not yet stored; the insert's OUTPUT clause returns the new identity,
            ' which becomes mID and is announced as ID.
            If mID = 0 Then
                cmd.CommandText = "Insert into WebArticleGroup1s (Name, Description, SortOrder) output inserted.WebArticleGroup1ID Values (@Name, @Description, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' Only the update needs the key parameter.
                cmd.Parameters.AddWithValue("WebArticleGroup1ID", mID)
                cmd.CommandText = "Update WebArticleGroup1s set Name=@Name, Description=@Description, SortOrder=@SortOrder where WebArticleGroup1ID=@WebArticleGroup1ID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("WEBgruppen er ikke gyldig" & vbNewLine & mError)
        End If
        ' Any exception from a handler is caught and dropped, so the save, already written, still
        ' returns normally.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The name is the only rule: Name "" sets the message and IsValid False, Name "A" clears
        ' both.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    Protected Overrides Sub InitMe()
        ' Records the key column name in the base class field mSqlId.
        mSqlId = "WebArticleGroup1ID"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Unlike InitMe, this also resets the sort order to 0 and leaves mSqlId alone.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mDescription = String.Empty
        mSortOrder = 0
        ValidateMe()
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property


    ''' <summary>
    ''' No per-column errors are given; the whole message is in Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by name using the culture-sensitive String.CompareTo. obj must be a non-Nothing
        ' WebArticleGroup1, otherwise the cast or the field access throws.
        Return mName.CompareTo(DirectCast(obj, WebArticleGroup1).mName)
    End Function


    Public Overrides Function ToString() As String
        ' The group shows as its name wherever it is turned into text.
        Return mName
    End Function

    ''' <summary>
    ''' Marks this object changed, in both the flag and the state, when a linked object's ID
    ''' changes.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub
End Class
