' Maps one row of the WebArticleGroup2s table to an editable ObjectBase object that carries a
' name, a description and a sort order. Reads go through FetchMe, writes through SaveMe, which
' inserts when mID is 0 and updates otherwise, and removal through DeleteMe; all three share
' SqlCon and close it when done. The valid flag and mError come from ValidateMe, which is rerun
' whenever the name can change, so an invalid object is refused at save time. Both CompareTo and
' ToString use the name.
Option Strict On
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID,Name,SortOrder", "Name", "WEBgruppe2", "WEBgrupper2")>
Public Class WebArticleGroup2
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    Private mDescription As String
    Private mName As String
    Private mSortOrder As Integer

    ''' <summary>
    ''' Empty when the object is valid, otherwise the validation message; Error returns it and
    ''' SaveMe includes it in its exception.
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
    ''' A zero ID skips the database and starts a new group. A non-zero ID whose row cannot be found
    ''' also ends in Init, giving an empty object rather than an error.
    ''' </summary>
    Public Sub New(ID As Integer)
        ' Constructor en der tager udgangspunkt i et ID.
        If ID = 0 OrElse FetchMe(Nothing, "WebArticleGroup2ID=" & ID, True) = False Then Init()
    End Sub
    Public Sub New(Name As String)
        ' Constructors der tager udgangspunkter, der ikke er ID.
        Init()
        Me.Name = Name
    End Sub

    '================================================================================================================
    ' Public Read/Write Properties
    '================================================================================================================

    <ALTALIOAttribute(PropertyType.Char, "", 100, "Webgr.2 navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' ChangeProperty gates the notification; validation reruns here because the name
            ' decides validity.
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
        Cmd.Parameters.AddWithValue("WebArticleGroup2ID", mID)
        Cmd.CommandText = "Delete from WebArticleGroup2s where WebArticleGroup2ID=@WebArticleGroup2ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' Error 547 is SQL Server's constraint-conflict number, here meaning another table
            ' still points at this group. The user gets a WarningException with the group name and
            ' that table; other SQL errors propagate as thrown.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Runs whether the delete succeeds or either throw path is taken, releasing the shared
            ' connection.
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the next row into the object, building its own filtered query when no reader is given.
    ''' A reader passed in by a caller can be left open with CloseReader False so more rows can
    ''' follow; False is returned when no row remains.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        Dim OldID As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select WebArticleGroup2ID, Name, Description, SortOrder from WebArticleGroup2s"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Because of CloseConnection, the connection lives as long as the reader, and closing
            ' the reader closes SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Only a different key sets OldID, e.g. 5 replaced by 9, so reloading the same row
            ' raises no OnIdChanged.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                OldID = True
            End If
            mName = CStr(IsNull(SqlReader(1), String.Empty))
            mDescription = CStr(IsNull(SqlReader(2), String.Empty))
            mSortOrder = SqlReader.GetInt32(3)
            If CloseReader Then SqlReader.Close()
            ' Clean and unchanged are set first so that the notifications below describe a saved
            ' state.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            If OldID Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed here even if the caller supplied it, since no rows are left.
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
            ' No ID yet means insert: OUTPUT inserted.WebArticleGroup2ID makes ExecuteScalar
            ' return the new key, e.g. 17, which is stored in mID and announced.
            If mID = 0 Then
                Cmd.CommandText = "Insert into WebArticleGroup2s (Name, Description, SortOrder) output inserted.WebArticleGroup2ID Values (@Name, @Description, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("WebArticleGroup2ID", mID)
                Cmd.CommandText = "Update WebArticleGroup2s set Name=@Name, Description=@Description, SortOrder=@SortOrder where WebArticleGroup2ID=@WebArticleGroup2ID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("WEBgruppen er ikke gyldig" & vbNewLine & mError)
        End If
        ' The Shared event reports saves from any WebArticleGroup2 instance, and a handler that
        ' throws is ignored, so the save still counts as done.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Validity depends only on the name: an empty name sets mError to "Navn kan ikke være blankt"
    ''' and clears IsValid, while any non-empty name makes the object valid.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then SetIsValid(True) Else SetIsValid(False)
    End Sub
    Protected Overrides Sub InitMe()
        mSqlId = "WebArticleGroup2ID"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Unlike InitMe, this also zeroes SortOrder; the empty name leaves the object invalid
    ''' afterwards.
    ''' </summary>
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
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    '================================================================================================================
    ' Implementering af Interface: IComparable
    '================================================================================================================

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Compares names with culture-sensitive String.CompareTo; the argument must be a
        ' WebArticleGroup2.
        Return mName.CompareTo(DirectCast(obj, WebArticleGroup2).mName)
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
