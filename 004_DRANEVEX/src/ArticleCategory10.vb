' Maps one row of the ArticleCategories10 table, keyed by ArticleCategory10ID with a single Name,
' onto a PELLANOR.ObjectBase object whose overridden FetchMe, SaveMe and DeleteMe use the inherited
' SqlCon connection. FetchMe, InitMe, ClearMe and the Name setter each call ValidateMe after
' touching the name, so SaveMe can refuse a blank name just by checking IsValid. A successful
' write then raises the shared SharedSaved event, so one subscription hears saves from every
' instance.
Option Strict On
Option Explicit On

<PELLANOR.ALTALIOClass("Name", "Name", "Varekategori10", "Varekategorier10")>
Public Class ArticleCategory10
    Inherits PELLANOR.ObjectBase
    Implements ComponentModel.IDataErrorInfo
    Implements IComparable


    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)
    Private mName As String
    ''' <summary>
    ''' Last message from ValidateMe, empty when the name is valid; Error returns it and SaveMe
    ''' appends it to its warning.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        ' ID 0 means a new record and skips the database; otherwise FetchMe reads the row
        ' matching e.g. ArticleCategory10ID=42, and when no row matches it falls back to Init
        ' as for a new record.
        If ID = 0 OrElse FetchMe(CType(Nothing, SqlClient.SqlDataReader), "ArticleCategory10ID=" & ID, True) = False Then Init()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New()
        Init()
        Me.Name = Name
    End Sub

    '***********************************************************************************
    '* Properties
    '***********************************************************************************
    <DRANEVEX(PELLANOR.PropertyType.AllObjectStates, "", 100, "Varekat.10", 39, "Varekat. 10")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    '***********************************************************************************
    '* Protected methods
    '***********************************************************************************
    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ArticleCategory10ID", CType(mID, Object))

        SqlCmd.CommandText = "Delete from ArticleCategories10 where ArticleCategory10ID=@ArticleCategory10ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error; it becomes a WarningException
            ' naming this category and the table parsed from the server message, while any
            ' other SQL error is rethrown unchanged.
            If (ex.Number = 547) Then Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one row either from a reader the caller passes in or from a new query built from
    ''' Filter, returning True when a row was read. With CloseReader False a caller's reader
    ''' stays open after a successful read so it can be advanced again; once no row is left it
    ''' is closed either way.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim PropChanged As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ArticleCategory10ID, Name from ArticleCategories10"
            ' Filter goes in as raw SQL after where, e.g. ArticleCategory10ID=7; an empty
            ' filter selects the whole table and only its first row is taken.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' OnIdChanged waits until all fields are set and fires only when the key differs,
            ' so refetching the row already held does not raise it.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                PropChanged = True
            End If
            ' A NULL name is read as an empty string, which ValidateMe then marks invalid.
            mName = CStr(IsNull(SqlReader(1), String.Empty))

            If CloseReader Then SqlReader.Close()
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.IsClean)
            SetIsChanged(False)
            ValidateMe()
            If PropChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed even if the caller supplied it, and the
            ' current fields stay as they were.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' An invalid object is never written; the Else branch throws with mError appended,
        ' e.g. the blank-name message.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            ' Size 50 caps the parameter, so a longer name is cut to 50 characters when sent.
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ArticleCategories10 (Name) output inserted.ArticleCategory10ID Values (@Name)"
                ' The OUTPUT clause makes ExecuteScalar return the new key, e.g. 15, which is
                ' stored in mID before ID and IdChanged are announced.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("ArticleCategory10ID", CType(mID, Object))
                SqlCmd.CommandText = "Update ArticleCategories10 set Name=@Name where ArticleCategory10ID=@ArticleCategory10ID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If
        ' Handler exceptions are swallowed so a failing subscriber cannot turn a completed
        ' save into an error; this point is reached only after a write, since the invalid
        ' branch throws first.
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub

    '***********************************************************************************
    '* Protected subs
    '***********************************************************************************
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Zero length is the only failure, so a name made of spaces passes.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    '***********************************************************************************
    '* Private Methods
    '***********************************************************************************
    Protected Overrides Sub InitMe()
        ' The empty name leaves a fresh object invalid until a name is set.
        mSqlId = "ArticleCategory10ID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ValidateMe()
    End Sub

    '***********************************************************************************
    '* IComparable
    '***********************************************************************************
    Public ReadOnly Property [Error]() As String Implements ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by name using the current culture's string comparison; obj must be an
        ' ArticleCategory10 or the cast throws InvalidCastException.
        Return mName.CompareTo(CType(obj, ArticleCategory10).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    '***********************************************************************************
    '* Events from other objects
    '***********************************************************************************
    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' When a linked object's ID changes, this object is marked changed and set to IsLoaded
        ' rather than IsClean.
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.IsLoaded)
    End Sub
End Class
