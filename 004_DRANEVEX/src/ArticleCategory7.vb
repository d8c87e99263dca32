' Maps one row of ArticleCategories7 (key and name) onto an ObjectBase object that loads, inserts,
' updates and deletes itself over the shared SqlCon connection. The constructors and the Name
' setter run ValidateMe, which keeps IsValid and the Error text in step with the name. SaveMe
' refuses to write while IsValid is false. FetchMe either runs its own select or reads the next
' row from a reader the caller passes in, then marks the object unchanged. After each insert or
' update, the class-wide SharedSaved event notifies every subscriber, whichever instance saved.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR
Imports DRANEVEX.My.Resources

<ALTALIOClass("Name", "Name", "Varekategori7", "Varekategorier7")> _
Public Class ArticleCategory7
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

#Region "Shared Events"
    ''' <summary>
    ''' Shared, so one handler receives saves from every ArticleCategory7 instance; the sender is
    ''' the saved object.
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
        ' An ID of 0, or an ID with no matching row, leaves a freshly initialised object with ID
        ' 0, so a later save inserts.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory7ID=" & ID, True) Then MyBase.Init()
    End Sub

    Public Sub New(Name As String)
        Init()
        ' Sets the property rather than the field, so the change is flagged and validation runs.
        Me.Name = Name
    End Sub

    <DRANEVEXAttribute(PropertyType.String, "", 100, "Varekat.7", 36, "Varekat. 7")> _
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
        SqlCmd.Parameters.AddWithValue("ArticleCategory7ID", mID)
        SqlCmd.CommandText = "Delete from ArticleCategories7 where ArticleCategory7ID=@ArticleCategory7ID"

        'Open connection and execute
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' Number 547 becomes a WarningException built from the localized foreign-key text, the
            ' category name and the table named in the server message; any other SQL error is
            ' rethrown unchanged.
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
    ''' Returns True after loading the next unread row, or closes the reader and returns False when
    ''' none is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

            'Set SQL command
            SqlCmd.CommandText = "Select ArticleCategory7ID, Name from ArticleCategories7"
            ' Filter is raw SQL placed after where; an empty filter selects every row, but only
            ' the first is loaded.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            'Open connection and get data reader
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Closing this reader also closes the connection.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            ' IdRead is set only when the row's ID differs from the current one, so OnIdChanged
            ' fires only on a real ID change.
            Dim IdRead As Boolean
            'Transfer data from reader to fields
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdRead = True
            End If
            ' A NULL name loads as an empty string, so ValidateMe never meets Nothing from the
            ' database.
            mName = CStr(ObjectBase.IsNull(SqlReader(1), String.Empty))

            'Close reader, set state and validate
            If CloseReader Then SqlReader.Close()
            ' With CloseReader False, the caller keeps the reader open to load further rows into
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
    ''' Invalid data throws a WarningException with the Norwegian message plus mError, touching
    ''' neither the database nor SharedSaved.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        'Validate data before save
        If IsValid Then
            'Open connection
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Setting Size to 50 caps the name sent to the server at 50 characters.
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand()

            'Set SQL parameters used for both Insert and Update
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50

            'Use a different SQL command for Insert and Update
            If mID = 0 Then
                'Insert Command, add new ID as primary key
                SqlCmd.CommandText = "Insert into ArticleCategories7 (Name) output inserted.ArticleCategory7ID Values (@Name)"
                ' ID 0 means a new row: the OUTPUT clause returns the generated key, say 12, which
                ' becomes mID, so the next save updates row 12.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar()))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                'Update Command, add ID to data, then update
                SqlCmd.Parameters.AddWithValue("ArticleCategory7ID", mID)
                SqlCmd.CommandText = "Update ArticleCategories7 set Name=@Name where ArticleCategory7ID=@ArticleCategory7ID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If

        ' Handler exceptions are swallowed, so a failing listener cannot make a finished save look
        ' failed.
        Try
            'Notify that object is saved
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch
        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        ' Only an empty name fails; a name of spaces has a length above zero and passes.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleCategory7ID"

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
        ' Orders by name using the current culture's comparison; obj must be an ArticleCategory7
        ' or the cast throws.
        Return mName.CompareTo(DirectCast(obj, ArticleCategory7).mName)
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
