' Maps one row of ArticleCategories9 (key and name) onto an ObjectBase object that loads, inserts,
' updates and deletes itself over the shared SqlCon connection. The constructors and the Name
' setter call ValidateMe, which keeps IsValid and the Error text consistent with the name. SaveMe
' refuses to write while IsValid is false. FetchMe runs its own select or consumes the next row of
' a reader handed in by the caller, then marks the object unchanged. Every successful insert or
' update raises the class-wide SharedSaved event for all subscribers.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR
Imports DRANEVEX.My.Resources

<ALTALIOClass("Name", "Name", "Varekategori9", "Varekategorier9")> _
Public Class ArticleCategory9
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

#Region "Shared Events"
    ''' <summary>
    ''' Shared, so listeners hear about saves of any ArticleCategory9 instance; the sender is the
    ''' saved object.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
#End Region

#Region "Properties"
    Private mName As String
    Private mError As String
#End Region

#Region "Methods"
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' ID 0, or an ID with no matching row, yields an initialised empty object with ID 0, which
        ' a later save inserts.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory9ID=" & ID, True) Then MyBase.Init()
    End Sub

    Public Sub New(Name As String)
        Init()
        ' The property is used instead of the field, so the change is flagged and validation runs.
        Me.Name = Name
    End Sub

    <DRANEVEXAttribute(PropertyType.String, "", 100, "Varekat.9", 38, "Varekat. 9")> _
    Public Property Name As String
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

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

        'Set SQL command
        SqlCmd.Parameters.AddWithValue("ArticleCategory9ID", mID)
        SqlCmd.CommandText = "Delete from ArticleCategories9 where ArticleCategory9ID=@ArticleCategory9ID"

        'Open connection and execute
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' Number 547 produces a WarningException built from the localized foreign-key text,
            ' the category name and the table parsed from the server message; any other SQL error
            ' is rethrown.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True after copying the next unread row into the fields, or closes the reader and
    ''' returns False when none remains.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

            'Set SQL command
            SqlCmd.CommandText = "Select ArticleCategory9ID, Name from ArticleCategories9"
            ' Filter is raw SQL added after where; an empty filter selects all rows, but only the
            ' first is loaded.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            'Open connection and get data reader
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Closing this reader closes the connection too.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            ' IdRead is set only when the row's ID differs from mID, so OnIdChanged fires only for
            ' a real ID change.
            Dim IdRead As Boolean
            'Transfer data from reader to fields
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdRead = True
            End If
            ' A NULL name loads as an empty string, so ValidateMe never gets Nothing from the
            ' database.
            mName = CStr(ObjectBase.IsNull(SqlReader(1), String.Empty))

            'Close reader, set state and validate
            If CloseReader Then SqlReader.Close()
            ' With CloseReader False, the reader stays open so the caller can load further rows
            ' into other objects.
            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ValidateMe()
            'Raise events
            If IdRead Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Invalid data throws a WarningException with the Norwegian message plus mError; the database
    ''' and SharedSaved are left untouched.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        'Validate data before save
        If IsValid Then
            'Open connection
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Setting Size to 50 truncates the name sent to the server at 50 characters.
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

            'Set SQL parameters used for both Insert and Update
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50

            'Use a different SQL command for Insert and Update
            If mID = 0 Then
                'Insert Command, add new ID as primary key
                SqlCmd.CommandText = "Insert into ArticleCategories9 (Name) output inserted.ArticleCategory9ID Values (@Name)"
                ' A zero ID inserts: OUTPUT hands back the new key, say 3, which becomes mID, so
                ' the next save updates row 3.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar()))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                'Update Command, add ID to data, then update
                SqlCmd.Parameters.AddWithValue("ArticleCategory9ID", mID)
                SqlCmd.CommandText = "Update ArticleCategories9 set Name=@Name where ArticleCategory9ID=@ArticleCategory9ID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If

        ' A listener that throws is ignored, so a completed save is never reported as failed.
        Try
            'Notify that object is saved
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch
        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        ' Only an empty name fails; a name made only of spaces passes.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleCategory9ID"

        mName = String.Empty

        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty

        ValidateMe()
    End Sub

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by name with the current culture's comparison; obj must be an ArticleCategory9 or
        ' the cast throws.
        Return mName.CompareTo(DirectCast(obj, ArticleCategory9).mName)
    End Function

    Public Overrides Function ToString() As String
        ' Bound lists and combo boxes show the category name.
        Return mName
    End Function

#End Region

    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

End Class
