' Stores product pictures, each optionally tied to a colour, in a companion SQL Server catalog
' whose name is the current catalog's name with "Images" appended, and exposes each picture as a
' bindable business object. The shared members look up that catalog in master or create it with
' its ArticleImages table. The shared availability flag they set controls every load, save and
' delete and feeds the validation rules. Each instance keeps its own connection to the images
' catalog and loads one row, either with its own query or from a reader handed in by a parent
' article. Saving inserts or updates that row with a resized picture, and validation messages are
' collected in a dictionary that backs IDataErrorInfo.
Imports System.Data.SqlClient
Imports System.Data
Imports System.ComponentModel
Imports PELLANOR

''' <summary>
''' One picture row linked to an article. Its state moves between clean and modified through the
''' base class, and it closes its connection after each database call.
''' </summary>
<ALTALIOClassAttribute("Image,ColorId", "ColorId", "Varebilde", "Varebilder")> Public Class ArticleImage
    Inherits ObjectBase
    Implements IDataErrorInfo, PELLANOR.IChild, IDisposable

#Region "Shared"
    ''' <summary>
    ''' Raised after any instance saves, so listeners see saves from every instance. Exceptions
    ''' thrown by handlers are swallowed in SaveMe.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)
    Public Shared Event SharedDelete As EventHandler(Of PELLANOR.DeletedEventArgs)
    ''' <summary>
    ''' Shared across all instances and set only by CheckImageDatabaseAvailiable. Until that runs,
    ''' every instance treats the picture database as missing.
    ''' </summary>
    Private Shared mImageDatabaseAvailiable As Boolean = False

    ''' <summary>
    ''' This property determines wether the Images database or table is created
    ''' </summary>
    Public Shared ReadOnly Property ImageDatabaseAvailiable As Boolean
        Get
            Return mImageDatabaseAvailiable
        End Get
    End Property

    ''' <summary>
    ''' Check if the database and table are created. If so set the ImageDatabasevailiableProperty to true
    ''' </summary>
    Public Shared Sub CheckImageDatabaseAvailiable()
        Try
            ' The catalog name is derived from the current connection; for example, a current
            ' catalog "Shop" gives "ShopImages". The query itself runs against master.
            Dim csb As New SqlConnectionStringBuilder(Database.CurrentDatabase)
            Dim ImagescatalogName As String = csb.InitialCatalog & "Images"
            csb.InitialCatalog = "Master"

            Using db As New SqlClient.SqlConnection(csb.ConnectionString)
                Dim dbCommand As SqlClient.SqlCommand = db.CreateCommand
                dbCommand.Parameters.AddWithValue("name", ImagescatalogName)
                dbCommand.CommandText = "select dbid from sysdatabases where name=@name"
                db.Open()
                ' A dbid means the catalog exists.
                If dbCommand.ExecuteScalar = 0 Then
                    mImageDatabaseAvailiable = False
                Else
                    mImageDatabaseAvailiable = True
                End If
                db.Close()
            End Using
        Catch ex As Exception
            ' Any failure, such as an unreachable server or no rights on master, counts as the
            ' database being unavailable rather than propagating.
            mImageDatabaseAvailiable = False
        End Try

        If mImageDatabaseAvailiable = True Then
            Dim csb As New SqlConnectionStringBuilder(Database.CurrentDatabase)
            With csb
                .InitialCatalog = .InitialCatalog & "Images"
                ' The database user is added only when the catalog exists, so calling this check
                ' again after MakeImageDatabase also grants access.
                Database.AddDbUser("<DB_USER>", "<DB_PASSWORD>", False, .ConnectionString)
            End With
        End If

    End Sub

    ''' <summary>
    ''' Creates the Image database and the table for the images. When checking again the ImageDatabaseAvailiableProperty should be set to true
    ''' </summary>
    Public Shared Function MakeImageDatabase() As Boolean
        ' Builds the same derived catalog name as the check, so both methods and InitMe agree on
        ' which database holds pictures.
        Dim csb As New SqlConnectionStringBuilder(Database.CurrentDatabase)
        With csb
            .InitialCatalog = .InitialCatalog & "Images"
        End With
        Try
            Database.CreateDataBase(csb.DataSource, csb.InitialCatalog, _
                                    csb.UserID, csb.Password)
        Catch ex As Exception
            ' Only a failure to create the database returns False. Errors while creating the table
            ' or adding the user propagate to the caller.
            Return False
        End Try
        Dim db As New SqlClient.SqlConnection(csb.ConnectionString)
        Dim dbCommand As SqlClient.SqlCommand = db.CreateCommand
        ' ColorId is nullable, so a picture can belong to the article as a whole. Picture uses the
        ' legacy image type for the raw bytes.
        dbCommand.CommandText = "Create table ArticleImages (ArticleImageId int IDENTITY(1,1) PRIMARY KEY" _
                                & ", ArticleId int" _
                                & ", ColorId int" _
                                & ", Picture Image)"
        db.Open()
        dbCommand.ExecuteNonQuery()
        db.Close()
        Database.AddDbUser("<DB_USER>", "<DB_PASSWORD>", False, csb.ConnectionString)
        ' The shared availability flag is left unchanged here, so the caller must run
        ' CheckImageDatabaseAvailiable before instances can load or save.
        Return True
    End Function

#End Region

#Region "Create,Delete,Init,Fetch,Save,Clear"
    Public Sub New()
        MyBase.New()
        ' mSqlId must be set before Init and Fetch, because the fetch filter is built from it.
        mSqlId = "ArticleImageId"
        Init()
    End Sub

    Public Sub New(ByVal Id As Integer)
        MyBase.New()
        mSqlId = "ArticleImageId"
        Init()
        ' Loads by primary key. If no row matches or the database is unavailable, the object keeps
        ' its initial values.
        Fetch(mSqlId & "=" & Id)
    End Sub

    Public Sub New(ByVal parent As Article)
        MyBase.New()
        mSqlId = "ArticleImageId"
        ' The parent is set before Init so that a later fetch or save uses the parent's ID instead
        ' of the stored ArticleId.
        mArticle = parent
        Init()
    End Sub

    Private mArticleId As Integer
    Private mArticle As Article
    <ALTALIOAttribute(PropertyType.liste, , 100, "Vare")> _
    Public ReadOnly Property Article() As Article
        Get
            ' Lazily loads the article from the stored ID on first access and caches it. A parent
            ' passed to the constructor is returned as is.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleId)
            End If
            Return mArticle
        End Get
    End Property

    Private mColorId As Integer
    <ALTALIOAttribute(PELLANOR.PropertyType.liste,, 50, "Farge ID")> _
    Public Property ColorId() As Integer
        Get
            Return mColorId
        End Get
        Set(ByVal value As Integer)
            If Me.ChangeProperty(mColorId, value) = True Then
                MyBase.OnPropertyChange("ColorId")
            End If
        End Set
    End Property

    Private mImage As Drawing.Image
    <ALTALIOAttribute(PELLANOR.PropertyType.liste, , 50, "Bilde")> _
    Public Property Image() As Drawing.Image
        Get
            Return mImage
        End Get
        Set(ByVal value As Drawing.Image)
            ' Disposes the previous image unless the same instance is assigned again, so the
            ' object owns whatever image it holds. Callers must not keep using an image after
            ' replacing it.
            If mImage Is Nothing = False AndAlso mImage Is value = False Then mImage.Dispose()
            mImage = value
            ' Revalidates before marking the object modified, so the "Image" rule and Error are
            ' current when the change notification fires.
            ValidateMe()
            MyBase.SetIsChanged(True)
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.objectIsModified)
            OnPropertyChange("Image")
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        ''Clear all properties 
        mColorId = Nothing
        If mImage Is Nothing = False Then mImage.Dispose()
        mImage = Nothing
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        ''Delete current object
        If ImageDatabaseAvailiable = True Then
            ' The instance connection opens only when needed and is closed in the Finally block,
            ' even after a failure.
            If mSqlCon.State = ConnectionState.Closed Then mSqlCon.Open()
            Dim dbCommand As SqlCommand = mSqlCon.CreateCommand
            dbCommand.Parameters.AddWithValue("ArticleImageId", mID)
            dbCommand.CommandText = "delete from ArticleImages where ArticleImageId=@ArticleImageId"
            Try
                dbCommand.ExecuteNonQuery()
            Catch ex As System.Data.SqlClient.SqlException
                ' SQL Server error 547 is a constraint conflict. It is turned into a
                ' WarningException naming the blocking table; every other SQL error is rethrown
                ' unchanged.
                If ex.Number = 547 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
                Else
                    Throw
                End If
            Finally
                mSqlCon.Close()
            End Try
            Try
                ' A failing listener cannot undo or mask a delete that has already succeeded.
                RaiseEvent SharedDelete(Me, New PELLANOR.DeletedEventArgs)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        ''Fetches the object from the Database or from an SqlReader
        If ImageDatabaseAvailiable = True Then
            'If master or child table fetch from the database
            If SqlReader Is Nothing Then
                Dim dbCommand As SqlCommand = mSqlCon.CreateCommand
                dbCommand.CommandText = "Select ArticleImageId, ArticleId, ColorId, Picture from ArticleImages"
                ' The filter is appended verbatim as a WHERE clause. It is ignored when a reader
                ' is supplied, as fill does.
                If String.IsNullOrEmpty(filter) = False Then
                    dbCommand.CommandText &= " where " & filter
                End If
                If mSqlCon.State = ConnectionState.Closed Then
                    mSqlCon.Open()
                End If
                ' CloseConnection makes closing the reader also close mSqlCon.
                SqlReader = dbCommand.ExecuteReader(CommandBehavior.CloseConnection)
            End If
            'Load custom properties from reader
            If SqlReader.Read Then
                ' Only one row is read per call. A caller passing a shared reader gets the next
                ' row on each call.
                mID = SqlReader.GetInt32(0)
                mArticleId = SqlReader.GetInt32(1)
                If SqlReader.IsDBNull(2) Then mColorId = Nothing Else mColorId = SqlReader.GetInt32(2)
                If mImage Is Nothing = False Then mImage.Dispose()
                ' The MemoryStream is not disposed because GDI+ needs the stream for as long as
                ' the image exists.
                mImage = Drawing.Image.FromStream(New IO.MemoryStream(SqlReader.GetSqlBinary(3).Value()), True)

                ' fill passes False so the parent can keep reading further rows from the same
                ' reader.
                If closeReader Then SqlReader.Close()
                MyBase.SetIsChanged(False)
                MyBase.SetObjectState(IObjectBase.ObjectStateEnum.objectIsClean)
                OnIdChanged()
                OnPropertyChange(String.Empty)
                ' When loaded under a parent whose ID differs from the stored ArticleId, the row
                ' is re-pointed to the parent and marked modified. For example, a row with
                ' ArticleId 5 under parent 7 becomes 7 and is written on the next save.
                If mArticle Is Nothing = False AndAlso mArticle.ID <> mArticleId Then
                    mArticleId = mArticle.ID
                    MyBase.SetIsChanged(True)
                    MyBase.SetObjectState(IObjectBase.ObjectStateEnum.objectIsModified)
                End If
                ValidateMe()
                Return True
            Else
                ' Closing here also closes a reader supplied by the caller once it has no rows
                ' left.
                SqlReader.Close()
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''Database connection
    Private mSqlCon As SqlConnection
    Protected Overrides Sub InitMe()
        ''Set up database connection
        Dim csb As New SqlConnectionStringBuilder(Database.CurrentDatabase)
        With csb
            .InitialCatalog = .InitialCatalog & "Images"
        End With
        ' Each instance owns this connection until Dispose; other methods open and close it around
        ' their own commands.
        mSqlCon = New SqlClient.SqlConnection(csb.ConnectionString)
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ''Store current object in database
        If ImageDatabaseAvailiable = True Then
            If IsValid Then
                ' Either a parent object or a stored ArticleId must exist before a row can be
                ' written.
                If mArticle Is Nothing AndAlso mArticleId = 0 Then Throw New WarningException("Bildet er ikke knyttet til noen artikkel")
                If mSqlCon.State = ConnectionState.Closed Then mSqlCon.Open()
                Dim dbCommand As SqlClient.SqlCommand = mSqlCon.CreateCommand
                dbCommand.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleId))
                dbCommand.Parameters.AddWithValue("ColorId", ObjectBase.IsNullIDDB(Nothing, mColorId))
                dbCommand.Parameters.Add("Picture", SqlDbType.Image)
                If mImage Is Nothing Then
                    dbCommand.Parameters("Picture").Value = DBNull.Value
                Else
                    ' The stored bytes are whatever the resize helper returns for 1500 by 1500
                    ' limits, not the image's original encoding.
                    dbCommand.Parameters("Picture").Value = Tools.ResizeImageAndReturnByteArray(mImage, 1500, 1500, True, False)
                End If


                ' An ID of 0 marks an object that has never been saved.
                If mID = 0 Then
                    'new object, insert into database
                    dbCommand.CommandText = "Insert into ArticleImages (ArticleId, ColorId, Picture)" _
                        & " output inserted.ArticleImageId" _
                            & " Values (@ArticleID, @ColorId, @Picture)"
                    ' OUTPUT returns the new identity value in the same statement, so the ID is
                    ' known without a second query.
                    MyBase.ChangeProperty(mID, Convert.ToInt32(dbCommand.ExecuteScalar))
                    OnIdChanged()
                Else
                    'Existing object, update database
                    dbCommand.Parameters.AddWithValue("ArticleImageId", mID)
                    dbCommand.CommandText = "Update ArticleImages set " _
                        & "ArticleID=@ArticleID" _
                        & ", ColorId=@ColorId" _
                        & ", Picture=@Picture" _
                        & " where ArticleImageId=@ArticleImageId"

                    dbCommand.ExecuteNonQuery()
                End If
                mSqlCon.Close()
            Else
                ' The localized validation text stays in Error; this exception only signals that
                ' the save was refused.
                Throw New WarningException("Bildet er ikke gyldig")
            End If

            Try
                RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Sub ValidateMe()
        ''Validate all properties and set mIsValid
        If mImageDatabaseAvailiable = False Then
            ' Uses the shared flag, so instances validated before the database check stay invalid
            ' until they are revalidated, for example by setting Image.
            mRules("Database") = "Bildedatabase er ikke opprettet. "
        Else
            mRules.Remove("Database")
        End If

        If mImage Is Nothing Then
            ' A picture is required, so a cleared or freshly created object is never valid.
            mRules("Image") = "Du må angi bilde. "
        Else
            mRules.Remove("Image")
        End If

        CheckRules()
    End Sub

    Private Sub CheckRules()
        ''Only allow setting IsValid if all rules are met. Set error message.
        If mRules.Count > 0 Then
            Dim s(mRules.Count) As String
            mRules.Values.CopyTo(s, 0)
            ' Messages are joined with CRLF, one rule per line, in the dictionary's enumeration
            ' order.
            Dim newError As String = Join(s, Chr(13) & Chr(10))
            If mError <> newError Then
                mError = newError
                OnPropertyChange("Error")
            End If
            MyBase.SetIsValid(False)
        Else

            If mError <> String.Empty Then
                ''Risk of endless recursion if we don't check!!
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            MyBase.SetIsValid(True)
        End If
    End Sub

#End Region

#Region "IdataErrorInfo"
    ''' <summary>
    ''' Keyed by property name, with an extra "Database" key for the shared availability rule. An
    ''' empty dictionary means the object is valid.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    Private mError As String = String.Empty
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Properties without a rule, including unknown column names, report no error.
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

#Region "IChild"
    Public Function fill(ByRef Sqlreader As SqlDataReader, ByVal parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' The filter string is unused here, because the parent's reader is always passed in; only
        ' the parent's ID matters, through FetchMe's re-pointing check.
        Return FetchMe(Sqlreader, "ArticleID=" & parent.ID, False)
    End Function
#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Releases the image and connection this object owns. The cached Article is left
                ' alone because it may be shared with a parent.
                If mImage Is Nothing = False Then mImage.Dispose()
                If mSqlCon Is Nothing = False Then mSqlCon.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Finalization is skipped because managed resources were already released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
