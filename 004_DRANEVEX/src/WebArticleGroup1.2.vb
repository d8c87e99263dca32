' Maps one row of the WebArticleGroup1s table to an editable ObjectBase object with Name,
' Description and SortOrder. FetchMe fills the fields from a reader, SaveMe inserts or updates
' depending on whether mID is still 0, and DeleteMe removes the row; each uses the shared SqlCon
' connection and closes it afterwards. ValidateMe keeps mError and the valid flag in step with the
' name, and it runs after each load, reset and name change, so SaveMe can refuse an invalid
' object. Sorting and display both go by the name.
Option Strict On
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID,Name,SortOrder", "Name", "WEBgruppe1", "WEBgrupper1")>
Public Class WebArticleGroup1
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    Private mDescription As String
    Private mName As String
    Private mSortOrder As Integer

    ''' <summary>
    ''' Holds the last validation message, or an empty string when valid; it is exposed through
    ''' IDataErrorInfo.Error and appended to the exception SaveMe throws.
    ''' </summary>
    Private mError As String

    '================================================================================================================
    '
    ' Definition af Delegates og Events
    '
    '================================================================================================================

    Public Shared Shadows Event SharedSaved As EventHandler(Of SavedEventArgs)

    '================================================================================================================
    ' Public Constructors, der kan kaldes direkte og returnere et Objekt
    '================================================================================================================

    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' ID 0 means a new, unsaved group. Any other ID is loaded by filter, and if no row matches,
    ''' the object falls back to Init, so a missing ID yields a blank object instead of an
    ''' exception.
    ''' </summary>
    Public Sub New(ID As Integer)
        ' Constructor en der tager udgangspunkt i et ID.
        If ID = 0 OrElse FetchMe(Nothing, "WebArticleGroup1ID=" & ID, True) = False Then Init()
    End Sub
    Public Sub New(Name As String)
        ' Constructors der tager udgangspunkter, der ikke er ID.
        Init()
        Me.Name = Name
    End Sub

    '================================================================================================================
    ' Public Read/Write Properties
    '================================================================================================================

    <ALTALIOAttribute(PropertyType.Char, "", 100, "Webgr.1 navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Notification and revalidation run only when ChangeProperty reports a changed value;
            ' the name is the only input ValidateMe checks, so this is the one setter that
            ' revalidates.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Char, "", 100, "Beskrivelse")>
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(value As String)
            If ChangeProperty(mDescription, value) Then OnPropertyChange("Description")
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Char, "", 70, "Sorter.")>
    Public Property SortOrder As Integer
        Get
            Return mSortOrder
        End Get
        Set(value As Integer)
            If ChangeProperty(mSortOrder, value) Then OnPropertyChange("SortOrder")
        End Set
    End Property

    '================================================================================================================
    ' Private, Protected og Friend implementering af ObjectBase
    '================================================================================================================

    Protected Overrides Sub DeleteMe()
        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("WebArticleGroup1ID", mID)
        Cmd.CommandText = "Delete from WebArticleGroup1s where WebArticleGroup1ID=@WebArticleGroup1ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server raises error 547 on a constraint conflict, here a row elsewhere still
            ' referencing this group. It becomes a WarningException naming the group and the
            ' referencing table, and any other SQL error is rethrown unchanged.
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
    ''' Loads one row into the fields. With SqlReader Nothing it opens its own reader over the
    ''' table, optionally filtered; a caller holding a reader can pass it in with CloseReader False
    ''' to keep reading further rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        Dim OldID As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select WebArticleGroup1ID, Name, Description, SortOrder from WebArticleGroup1s"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties SqlCon to the reader, so closing the reader also closes the
            ' connection; with CloseReader False it stays open until the caller closes the reader.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' OldID is set only when the loaded key differs, e.g. 0 on a fresh object becoming 12,
            ' so OnIdChanged fires for a real change and not when the same row is reloaded.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                OldID = True
            End If
            mName = CStr(IsNull(SqlReader(1), String.Empty))
            mDescription = CStr(IsNull(SqlReader(2), String.Empty))
            mSortOrder = SqlReader.GetInt32(3)
            If CloseReader Then SqlReader.Close()
            ' The state is marked clean and unchanged before any notification, so handlers see a
            ' freshly loaded object.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            If OldID Then OnIdChanged()
            ' An empty property name follows the PropertyChanged convention that every property
            ' may have changed.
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
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.AddWithValue("Description", mDescription)
            Cmd.Parameters.AddWithValue("SortOrder", mSortOrder)
            ' A zero mID means the row does not exist yet: the OUTPUT clause returns the new
            ' identity through ExecuteScalar, e.g. 42, which becomes mID before the ID
            ' notifications.
            If mID = 0 Then
                Cmd.CommandText = "Insert into WebArticleGroup1s (Name, Description, SortOrder) output inserted.WebArticleGroup1ID Values (@Name, @Description, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("WebArticleGroup1ID", mID)
                Cmd.CommandText = "Update WebArticleGroup1s set Name=@Name, Description=@Description, SortOrder=@SortOrder where WebArticleGroup1ID=@WebArticleGroup1ID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("WEBgruppen er ikke gyldig" & vbNewLine & mError)
        End If
        ' SharedSaved is Shared, so subscribers hear about saves of every WebArticleGroup1
        ' instance; exceptions from handlers are caught and dropped, so the completed save is
        ' still reported as success.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The only rule is a non-empty name: Name "" gives mError "Navn kan ikke være blankt" and
    ''' IsValid False, while any other name clears mError and sets IsValid True.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then SetIsValid(True) Else SetIsValid(False)
    End Sub
    Protected Overrides Sub InitMe()
        mSqlId = "WebArticleGroup1ID"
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

    '================================================================================================================
    ' Implementering af Interface: IDataErrorInfo
    '================================================================================================================

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Errors are not reported per column; every column returns an empty string, and the
    ''' whole-object message is in Error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    '================================================================================================================
    ' Implementering af Interface: IComparable
    '================================================================================================================

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by name using String.CompareTo, which is culture-sensitive; obj must be a
        ' WebArticleGroup1 for the cast to succeed.
        Return mName.CompareTo(DirectCast(obj, WebArticleGroup1).mName)
    End Function

    '================================================================================================================
    ' Public Ovreridable Functions (Virtual) og Overrides Sub
    '================================================================================================================

    Public Overrides Function ToString() As String
        Return mName
    End Function

    '================================================================================================================
    ' private Event Handlers
    '================================================================================================================

    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        ' This event i raised, when a child object is saved and gets a new ID.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
    End Sub
End Class
