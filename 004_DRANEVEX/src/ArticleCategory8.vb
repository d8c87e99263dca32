' Maps one row of ArticleCategories8 (key and name) onto an ObjectBase object that loads, inserts,
' updates and deletes itself over the shared SqlCon connection. The constructors and the Name
' setter run ValidateMe, which keeps IsValid and the Error text matching the name. SaveMe will not
' write while IsValid is false. FetchMe either issues its own select or takes the next row from a
' reader supplied by the caller, then marks the object unchanged. Each insert or update ends by
' raising the class-wide SharedSaved event for all subscribers.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR
Imports DRANEVEX.My.Resources

<ALTALIOClass("Name", "Name", "Varekategori8", "Varekategorier8")> _
Public Class ArticleCategory8
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

#Region "Shared Events"
    ''' <summary>
    ''' Declared Shared, so one subscription covers saves from every ArticleCategory8 instance; the
    ''' sender is the saved object.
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
        ' For ID 0, or an ID with no row, the object is initialised empty with ID 0, and saving it
        ' inserts.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory8ID=" & ID, True) Then MyBase.Init()
    End Sub

    Public Sub New(Name As String)
        Init()
        ' Assigns through the property, so the change is flagged and the name is validated.
        Me.Name = Name
    End Sub

    <DRANEVEXAttribute(PropertyType.String, "", 100, "Varekat.8", 37, "Varekat. 8")> _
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
        SqlCmd.Parameters.AddWithValue("ArticleCategory8ID", mID)
        SqlCmd.CommandText = "Delete from ArticleCategories8 where ArticleCategory8ID=@ArticleCategory8ID"

        'Open connection and execute
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' Number 547 is turned into a WarningException built from the localized foreign-key
            ' text, this name and the table parsed from the server message; other SQL errors are
            ' rethrown.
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
    ''' Loads the next unread row and returns True, or closes the reader and returns False when no
    ''' row remains.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

            'Set SQL command
            SqlCmd.CommandText = "Select ArticleCategory8ID, Name from ArticleCategories8"
            ' Filter is raw SQL appended after where; with an empty filter every row is selected,
            ' but only the first is loaded.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            'Open connection and get data reader
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' The connection closes together with this reader.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            ' IdRead becomes True only if the row's ID differs from mID, so OnIdChanged fires only
            ' when the ID really changes.
            Dim IdRead As Boolean
            'Transfer data from reader to fields
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdRead = True
            End If
            ' A NULL name becomes an empty string, so validation never sees Nothing from the
            ' database.
            mName = CStr(ObjectBase.IsNull(SqlReader(1), String.Empty))

            'Close reader, set state and validate
            If CloseReader Then SqlReader.Close()
            ' With CloseReader False, the caller can keep reading rows from the same reader into
            ' other objects.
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
    ''' Invalid data throws a WarningException with the Norwegian message and mError, skipping both
    ''' the database and SharedSaved.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        'Validate data before save
        If IsValid Then
            'Open connection
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' The parameter's Size of 50 limits the name sent to 50 characters.
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

            'Set SQL parameters used for both Insert and Update
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50

            'Use a different SQL command for Insert and Update
            If mID = 0 Then
                'Insert Command, add new ID as primary key
                SqlCmd.CommandText = "Insert into ArticleCategories8 (Name) output inserted.ArticleCategory8ID Values (@Name)"
                ' ID 0 triggers the insert: OUTPUT returns the new key, say 7, which is stored in
                ' mID, so the next save updates row 7.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar()))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                'Update Command, add ID to data, then update
                SqlCmd.Parameters.AddWithValue("ArticleCategory8ID", mID)
                SqlCmd.CommandText = "Update ArticleCategories8 set Name=@Name where ArticleCategory8ID=@ArticleCategory8ID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If

        ' Exceptions from handlers are swallowed, so a broken listener cannot turn a completed
        ' save into an error.
        Try
            'Notify that object is saved
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch
        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        ' Only an empty name fails; whitespace alone counts as a name.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleCategory8ID"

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
        ' Sorts by name with the current culture's comparison; obj must be an ArticleCategory8 or
        ' the cast throws.
        Return mName.CompareTo(DirectCast(obj, ArticleCategory8).mName)
    End Function

    Public Overrides Function ToString() As String
        ' Bound lists and combo boxes display the name.
        Return mName
    End Function

#End Region

    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

End Class
