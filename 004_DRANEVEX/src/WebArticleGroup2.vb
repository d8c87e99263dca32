' Maps one second-level web article group to a row of the WebArticleGroup2s table and back,
' through the ObjectBase lifecycle. Building by ID runs FetchMe, which copies a row into the
' fields and resets the object to Old and unchanged; setters pass edits through ChangeProperty and
' raise change notifications. SaveMe chooses insert or update from whether the ID is 0 and
' afterwards raises the shared SharedSaved event. Name validation drives IsValid and the
' IDataErrorInfo error, and DeleteMe reports a blocked delete as a WarningException.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel
<ALTALIOClass("ID,Name,SortOrder", "Name", "WEBgruppe2", "WEBgrupper2")> _
Public Class WebArticleGroup2
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable
    Private mDescription As String
    Private mName As String
    Private mSortOrder As Integer

    ''' <summary>
    ''' Declared Shared, so subscribers receive saves from all WebArticleGroup2 objects.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    ''' <summary>
    ''' Message from the last validation, empty meaning valid; read through Error and added to the
    ''' invalid-save exception.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' ID 0 never queries because of OrElse, and a missing row makes FetchMe return False; both
        ' cases leave an empty new object. Nothing as reader makes FetchMe build its own query,
        ' and True closes the reader after the single row.
        If ID = 0 OrElse Not FetchMe(Nothing, "WebArticleGroup2ID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Assigned through Name so change tracking and validation apply.
        Me.Name = Name
    End Sub


    <ALTALIOAttribute(PropertyType.OptionalProperty, "", 100, "Webgr.2 navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' ValidateMe is called only when ChangeProperty reports an actual change; only the
            ' name carries a rule.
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
        cmd.Parameters.AddWithValue("WebArticleGroup2ID", mID)
        cmd.CommandText = "Delete from WebArticleGroup2s where WebArticleGroup2ID=@WebArticleGroup2ID"

        ' The open connection is reused if present, and the Finally closes it on every path.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint violation, typically a referencing row in
            ' another table. It is rethrown as a WarningException with the group name and the
            ' table name read from the message; other errors propagate as they are.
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
    ''' Consumes one row from a caller-supplied reader, for iterating a result set, or from a query
    ''' built here with Filter added as a where clause when not empty. Returns False after closing
    ''' the reader when no row remains.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim Cmd As SqlCommand
        Dim IDChanged As Boolean
        If SqlReader Is Nothing Then
            Cmd = SqlCon.CreateCommand
            Cmd.CommandText = "Select WebArticleGroup2ID, Name, Description, SortOrder from WebArticleGroup2s"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' With CloseConnection, closing the reader closes SqlCon as well.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' OnIdChanged fires only when the ID really differs, e.g. 3 to 7, not when the same
            ' row is read again.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            mDescription = IsNull(SqlReader(2), String.Empty)
            ' GetInt32 is used here with no null check, unlike the text columns.
            mSortOrder = SqlReader.GetInt32(3)
            If CloseReader Then SqlReader.Close()
            ' The object is marked Old and unchanged before validation and notification.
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
        ' Saving an invalid group throws before any SQL runs.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Description", mDescription)
            cmd.Parameters.AddWithValue("SortOrder", mSortOrder)

            ' ID 0 means the row does not exist yet; the OUTPUT clause returns the generated key,
            ' which becomes mID and is announced.
            If mID = 0 Then
                cmd.CommandText = "Insert into WebArticleGroup2s (Name, Description, SortOrder) output inserted.WebArticleGroup2ID Values (@Name, @Description, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The key parameter is added only for the update.
                cmd.Parameters.AddWithValue("WebArticleGroup2ID", mID)
                cmd.CommandText = "Update WebArticleGroup2s set Name=@Name, Description=@Description, SortOrder=@SortOrder where WebArticleGroup2ID=@WebArticleGroup2ID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("WEBgruppen er ikke gyldig" & vbNewLine & mError)
        End If
        ' Handler failures are caught and ignored, so a committed save still completes normally.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Only an empty name fails: "" yields the message and IsValid False, while any non-empty
        ' name clears both.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    Protected Overrides Sub InitMe()
        ' Stores the key column name in the inherited mSqlId.
        mSqlId = "WebArticleGroup2ID"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Also zeroes the sort order, which InitMe does not touch, and keeps mSqlId.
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
    ''' Always returns an empty string; all messages go through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Culture-sensitive comparison of names; obj has to be a non-Nothing WebArticleGroup2, or
        ' the cast or the field access throws.
        Return mName.CompareTo(DirectCast(obj, WebArticleGroup2).mName)
    End Function


    Public Overrides Function ToString() As String
        ' The name is the text shown for this object.
        Return mName
    End Function

    ''' <summary>
    ''' A linked object's ID change sets the changed flag and the Changed state on this one.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub
End Class
