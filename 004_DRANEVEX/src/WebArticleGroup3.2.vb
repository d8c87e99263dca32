' Maps one row of the WebArticleGroup3s table to an editable object with Name, Description and
' SortOrder, plugged into ObjectBase through overrides for fetch, save, delete, init and clear.
' FetchMe fills the fields and resets the change state. SaveMe inserts when the ID is 0 and
' updates otherwise, and DeleteMe removes the row by ID. ValidateMe keeps the validity flag and
' mError in step with Name, and it is rerun after every load, reset and Name change. A successful
' save raises the shared SharedSaved event for listeners of every instance.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID,Name,SortOrder", "Name", "WEBgruppe3", "WEBgrupper3")>
Public Class WebArticleGroup3
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    ''' <summary>
    ''' Shared, so one subscription hears the saves of every instance; SaveMe raises it only after
    ''' its database write has run without throwing.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    Private mDescription As String
    Private mName As String
    Private mSortOrder As Integer
    ''' <summary>
    ''' Text of the current validation failure, empty when valid; it is exposed through Error and
    ''' appended to the warning that SaveMe throws.
    ''' </summary>
    Private mError As String

    Public Sub New()
        Init()
    End Sub

    Public Sub New(ID As Integer)
        ' A nonzero ID loads the matching row and returns; ID 0, or no matching row, falls back to
        ' the same Init as the parameterless constructor.
        If ID <> 0 AndAlso Me.FetchMe(Nothing, "WebArticleGroup3ID=" & ID, True) Then Return
        Init()
    End Sub
    Public Sub New(Name As String)
        Init()
        Me.Name = Name
    End Sub

    <ALTALIO(PropertyType.String, "", 100, "Webgr.3 navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Only a real change notifies and revalidates, and Name is the one field that
            ' validation checks.
            If ChangeProperty(mName, value) Then
                Me.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.String, "", 100, "Beskrivelse")>
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(value As String)
            If ChangeProperty(mDescription, value) Then
                Me.OnPropertyChange("Description")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.String, "", 70, "Sorter.")>
    Public Property SortOrder() As Integer
        Get
            Return mSortOrder
        End Get
        Set(value As Integer)
            If ChangeProperty(mSortOrder, value) Then
                Me.OnPropertyChange("SortOrder")
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand = Me.SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("WebArticleGroup3ID", mID)
        SqlCmd.CommandText = "Delete from WebArticleGroup3s where WebArticleGroup3ID=@WebArticleGroup3ID"
        If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch e As SqlException
            ' SQL Server error 547 is a constraint violation; it is rethrown as a warning that
            ' names this group and the referencing table taken from the error text.
            If e.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            ' Runs on success and failure alike, so the connection opened above is closed after
            ' the delete.
            Me.SqlCon.Close()
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = Me.SqlCon.CreateCommand
            SqlCmd.CommandText = "Select WebArticleGroup3ID, Name, Description, SortOrder from WebArticleGroup3s"
            ' Filter is appended as raw SQL after WHERE; an empty filter selects all rows, of
            ' which only the first is read.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        Dim idHasChanged As Boolean
        If SqlReader.Read Then
            ' OnIdChanged below fires only when the row's ID differs from the current one, and
            ' only after state and validity have been reset.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                idHasChanged = True
            End If
            mName = CStr(IsNull(SqlReader.Item(1), String.Empty))
            mDescription = CStr(IsNull(SqlReader.Item(2), String.Empty))
            mSortOrder = SqlReader.GetInt32(3)
            ' A caller that passes its own reader with CloseReader False can call FetchMe again to
            ' load the next row into another object.
            If CloseReader Then SqlReader.Close()

            Me.SetObjectState(IObjectBase.ObjectStateEnum.OSavedClean)
            Me.SetIsChanged(False)
            ValidateMe()
            If idHasChanged Then Me.OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed whatever CloseReader says.
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            Dim SqlCmd As SqlCommand = Me.SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("Description", mDescription)
            SqlCmd.Parameters.AddWithValue("SortOrder", mSortOrder)
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into WebArticleGroup3s (Name, Description, SortOrder) output inserted.WebArticleGroup3ID " &
                    "Values (@Name, @Description, @SortOrder)"
                ' The OUTPUT clause makes ExecuteScalar return the new identity, which is stored
                ' in mID before the ID notifications fire.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                Me.OnPropertyChange("ID")
                Me.OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("WebArticleGroup3ID", mID)
                SqlCmd.CommandText = "Update WebArticleGroup3s set Name=@Name, Description=@Description, SortOrder=@SortOrder where WebArticleGroup3ID=@WebArticleGroup3ID"
                SqlCmd.ExecuteNonQuery()
            End If
            Me.SqlCon.Close()
        Else
            Throw New WarningException("WEBgruppen er ikke gyldig" & vbCrLf & mError)
        End If
        ' Reached only on the valid path, because the invalid branch throws first; an exception
        ' thrown by a handler is caught and dropped here.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Only a zero-length name fails; a name of spaces, such as "  " with length 2, passes.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then
            Me.SetIsValid(True)
        Else
            Me.SetIsValid(False)
        End If
    End Sub
    Protected Overrides Sub InitMe()
        ' Gives the base class the key column name of this table.
        mSqlId = "WebArticleGroup3ID"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mDescription = String.Empty
        mSortOrder = 0
        ValidateMe()
    End Sub
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Returns no message for any column, so bindings see only the Error summary.
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Compares names with culture-sensitive string ordering; obj must be a WebArticleGroup3,
        ' or the cast throws InvalidCastException.
        Return mName.CompareTo(CType(obj, WebArticleGroup3).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        ' Any IdChanged event routed to this handler marks the object as changed, so it counts as
        ' unsaved again.
        Me.SetIsChanged(True)
        Me.SetObjectState(IObjectBase.ObjectStateEnum.OChanged)
    End Sub
End Class
