' Stores one picture per article, optionally tagged with a colour id, in a separate database named
' after the current catalog plus "Images", with its own connection per instance. A shared flag set
' by CheckImageDatabaseAvailiable gates fetch, save and delete: while it is False they do nothing
' and fetch returns False, and ValidateMe adds a "Database" rule that keeps IsValid False.
' MakeImageDatabase creates the database and table but leaves the flag alone, so
' CheckImageDatabaseAvailiable must run afterwards. Rule messages are kept per key in mRules;
' CheckRules joins them into Error and Item returns them by key. Shared events report saves and
' deletes, and each instance owns its Image and connection and frees them in Dispose.
Imports System.ComponentModel
Imports System.Drawing
Imports PELLANOR

<ALTALIOClass("Image,ColorId", "ColorId", "Varebilde", "Varebilder")>
Public Class ArticleImage
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild
    Implements IDisposable

    ''' <summary>
    ''' Shared events fire for every instance, so one subscription hears about all image saves and
    ''' deletes.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    Public Shared Event SharedDelete As EventHandler(Of DeletedEventArgs)

    ''' <summary>
    ''' One flag for the whole process, False until a check finds the database.
    ''' </summary>
    Private Shared _mImageDatabaseAvailiable As Boolean = False
    Private mArticleId As Integer
    Private mArticle As Article
    Private mColorId As Integer
    Private mImage As Image
    Private mSqlCon As SqlClient.SqlConnection
    Private mRules As New Dictionary(Of String, String)
    Private mError As String = String.Empty

    Public Shared ReadOnly Property ImageDatabaseAvailiable As Boolean
        Get
            Return mImageDatabaseAvailiable
        End Get
    End Property
    Private Shared Property mImageDatabaseAvailiable As Boolean
        Get
            Return _mImageDatabaseAvailiable
        End Get
        Set(ByVal value As Boolean)
            _mImageDatabaseAvailiable = value
        End Set
    End Property
    Public Shared Sub CheckImageDatabaseAvailiable()
        Try
            ' Example: for catalog "Shop" it looks for "ShopImages" in master's sysdatabases,
            ' using the same server and credentials.
            Dim csb As New SqlClient.SqlConnectionStringBuilder(Database.CurrentDatabase)
            Dim DatabaseName As String = csb.InitialCatalog & "Images"
            csb.InitialCatalog = "Master"
            Using con As New SqlClient.SqlConnection(csb.ConnectionString)
                Dim cmd As SqlClient.SqlCommand = con.CreateCommand
                cmd.Parameters.AddWithValue("name", DatabaseName)
                cmd.CommandText = "select dbid from sysdatabases where name=@name"
                con.Open()
                ' A zero result marks the database as absent, and any exception during the lookup
                ' also leaves the flag False.
                If cmd.ExecuteScalar = 0 Then
                    mImageDatabaseAvailiable = False
                Else
                    mImageDatabaseAvailiable = True
                End If
                con.Close()
            End Using
        Catch ex As Exception
            mImageDatabaseAvailiable = False
        End Try
        If mImageDatabaseAvailiable Then
            Dim imageCsb As New SqlClient.SqlConnectionStringBuilder(Database.CurrentDatabase)
            imageCsb.InitialCatalog &= "Images"
            Database.AddDbUser("YOUR_DB_USER", "YOUR_DB_PASSWORD", False, imageCsb.ConnectionString)
        End If
    End Sub
    Public Shared Function MakeImageDatabase() As Boolean
        ' If CreateDataBase throws, the method returns False before any table is created; errors
        ' raised while creating the table propagate to the caller.
        Dim csb As New SqlClient.SqlConnectionStringBuilder(Database.CurrentDatabase)
        csb.InitialCatalog &= "Images"
        Try
            Database.CreateDataBase(csb.DataSource, csb.InitialCatalog, csb.UserID, csb.Password)
        Catch ex As Exception
            Return False
        End Try

        Dim con As New SqlClient.SqlConnection(csb.ConnectionString)
        Dim cmd As SqlClient.SqlCommand = con.CreateCommand
        ' The connection points at the new database, so ArticleImages with its identity key is
        ' created there.
        cmd.CommandText = "Create table ArticleImages (ArticleImageId int IDENTITY(1,1) PRIMARY KEY, ArticleId int, ColorId int, Picture Image)"
        con.Open()
        cmd.ExecuteNonQuery()
        con.Close()
        Database.AddDbUser("YOUR_DB_USER", "YOUR_DB_PASSWORD", False, csb.ConnectionString)
        Return True
    End Function
    Public Sub New()
        ' Every constructor sets mSqlId before Init; InitMe builds the per-instance connection
        ' that FetchMe and SaveMe use.
        mSqlId = "ArticleImageId"
        Init()
    End Sub
    Public Sub New(ByVal Id As Integer)
        mSqlId = "ArticleImageId"
        Init()
        ' Fetch runs after Init so that the connection exists; when no row matches, the object
        ' stays blank.
        Fetch(mSqlId & "=" & Id)
    End Sub
    Public Sub New(ByVal parent As Article)
        mSqlId = "ArticleImageId"
        ' The article is set before Init so that later fetches reconcile against it.
        mArticle = parent
        Init()
    End Sub
    <ALTALIOAttribute(PropertyType.ptString, "", 100, "Vare")> Public ReadOnly Property Article As Article
        Get
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleId)
            End If
            Return mArticle
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ptString, "", 50, "Farge ID")> Public Property ColorId As Integer
        Get
            Return mColorId
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mColorId, value) Then
                OnPropertyChange("ColorId")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.ptString, "", 50, "Bilde")> Public Property Image As Image
        Get
            Return mImage
        End Get
        Set(ByVal value As Image)
            ' Disposes the old picture unless the same instance is assigned again, so the setter
            ' takes ownership and a replaced image must not be used afterwards. Unlike ColorId,
            ' the object is marked changed on every assignment.
            If mImage IsNot Nothing AndAlso mImage IsNot value Then
                mImage.Dispose()
            End If
            mImage = value
            ValidateMe()
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Endret)
            OnPropertyChange("Image")
        End Set
    End Property
    Protected Overrides Sub ClearMe()
        mColorId = 0
        If mImage IsNot Nothing Then mImage.Dispose()
        mImage = Nothing
        ValidateMe()
    End Sub
    Protected Overrides Sub DeleteMe()
        ' Without the image database nothing is deleted and no event is raised.
        If ImageDatabaseAvailiable Then
            If mSqlCon.State = ConnectionState.Closed Then mSqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = mSqlCon.CreateCommand
            cmd.Parameters.AddWithValue("ArticleImageId", mID)
            cmd.CommandText = "delete from ArticleImages where ArticleImageId=@ArticleImageId"
            Try
                cmd.ExecuteNonQuery()
            Catch ex As SqlClient.SqlException
                ' Constraint conflict 547 becomes a WarningException naming the id and the table;
                ' other SQL errors are rethrown.
                If ex.Number = 547 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
                Else
                    Throw
                End If
            Finally
                mSqlCon.Close()
            End Try
            ' Handler exceptions are swallowed because the row is already gone and the delete
            ' should not look failed.
            Try
                RaiseEvent SharedDelete(Me, New DeletedEventArgs)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        If ImageDatabaseAvailiable Then
            If SqlReader Is Nothing Then
                Dim cmd As SqlClient.SqlCommand = mSqlCon.CreateCommand
                cmd.CommandText = "Select ArticleImageId, ArticleId, ColorId, Picture from ArticleImages"
                If Not String.IsNullOrEmpty(filter) Then
                    cmd.CommandText &= " where " & filter
                End If
                If mSqlCon.State = ConnectionState.Closed Then mSqlCon.Open()
                ' CloseConnection ties mSqlCon to the reader, so closing the reader also closes
                ' the connection.
                SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If
            If SqlReader.Read Then
                mID = SqlReader.GetInt32(0)
                mArticleId = SqlReader.GetInt32(1)
                ' A null colour is read as 0.
                If SqlReader.IsDBNull(2) Then
                    mColorId = 0
                Else
                    mColorId = SqlReader.GetInt32(2)
                End If
                ' The previous picture is disposed before it is replaced, so repeated fill calls
                ' on one instance release each old image.
                If mImage IsNot Nothing Then mImage.Dispose()
                ' The MemoryStream is left open, as GDI+ needs the source stream for the image's
                ' lifetime.
                mImage = Image.FromStream(New System.IO.MemoryStream(SqlReader.GetSqlBinary(3).Value), True)
                If closeReader Then SqlReader.Close()
                SetIsChanged(False)
                SetObjectState(IObjectBase.ObjectStateEnum.lesObjekt)
                OnIdChanged()
                OnPropertyChange(String.Empty)
                ' An assigned article whose ID differs from the stored one overrides it and marks
                ' the object changed, so the next save relinks the picture.
                If Not mArticle Is Nothing Then
                    If mArticle.ID <> mArticleId Then
                        mArticleId = mArticle.ID
                        SetIsChanged(True)
                        SetObjectState(IObjectBase.ObjectStateEnum.Endret)
                    End If
                End If
                ' Validation runs after reconciliation, so the rules reflect the loaded image.
                ValidateMe()
                Return True
            Else
                SqlReader.Close()
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Protected Overrides Sub InitMe()
        Dim csb As New SqlClient.SqlConnectionStringBuilder(Database.CurrentDatabase)
        csb.InitialCatalog &= "Images"
        mSqlCon = New SqlClient.SqlConnection(csb.ConnectionString)
        ValidateMe()
    End Sub
    Protected Overrides Sub SaveMe()
        If ImageDatabaseAvailiable Then
            If IsValid Then
                ' Either an article object or a stored article id is enough to save.
                If mArticle Is Nothing AndAlso mArticleId = 0 Then
                    Throw New WarningException("Bildet er ikke knyttet til noen artikkel")
                Else
                    If mSqlCon.State = ConnectionState.Closed Then mSqlCon.Open()
                    Dim cmd As SqlClient.SqlCommand = mSqlCon.CreateCommand
                    cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleId))
                    ' No object is passed for the colour, so its value goes through the same
                    ' conversion as an article id without an object.
                    cmd.Parameters.AddWithValue("ColorId", IsNullIDDB(Nothing, mColorId))
                    cmd.Parameters.Add("Picture", SqlDbType.Image)
                    If mImage Is Nothing Then
                        cmd.Parameters("Picture").Value = DBNull.Value
                    Else
                        ' What is stored is the byte array returned by
                        ' Tools.ResizeImageAndReturnByteArray with limits 1500 and 1500, not
                        ' mImage itself.
                        cmd.Parameters("Picture").Value = Tools.ResizeImageAndReturnByteArray(mImage, 1500, 1500, True, False)

                    End If
                    If mID = 0 Then
                        ' The OUTPUT clause returns the new identity, which ExecuteScalar hands to
                        ' ChangeProperty.
                        cmd.CommandText = "Insert into ArticleImages (ArticleId, ColorId, Picture) output inserted.ArticleImageId Values (@ArticleID, @ColorId, @Picture)"
                        ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar()))
                        OnIdChanged()
                    Else
                        cmd.Parameters.AddWithValue("ArticleImageId", mID)
                        cmd.CommandText = "Update ArticleImages set ArticleID=@ArticleID, ColorId=@ColorId, Picture=@Picture where ArticleImageId=@ArticleImageId"
                        cmd.ExecuteNonQuery()
                    End If
                    mSqlCon.Close()
                End If
            Else
                Throw New WarningException("Bildet er ikke gyldig")
            End If
            Try
                ' Raised after both insert and update; handler exceptions are swallowed so that a
                ' listener's failure does not make a completed save look failed.
                RaiseEvent SharedSaved(Me, New SavedEventArgs)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Protected Sub ValidateMe()
        ' Reads the shared flag each time it runs, so an instance validated before the check keeps
        ' the "Database" rule until it validates again.
        If Not mImageDatabaseAvailiable Then
            mRules("Database") = "Bildedatabase er ikke opprettet. "
        Else
            mRules.Remove("Database")
        End If
        If mImage Is Nothing Then
            mRules("Image") = "Du må angi bilde. "
        Else
            mRules.Remove("Image")
        End If

        CheckRules()
    End Sub
    Private Sub CheckRules()
        ' Messages are joined with newlines, and "Error" is announced only when the joined text
        ' differs from the previous one.
        If mRules.Count > 0 Then
            Dim a(mRules.Count) As String
            mRules.Values.CopyTo(a, 0)
            Dim tempError As String = Join(a, vbNewLine)
            If mError <> tempError Then
                mError = tempError
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            ' With no rules left, the error is cleared and announced only if it was not already
            ' empty.
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Keys are the rule names "Database" and "Image"; any other column gets an empty
            ' string.
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public Function fill(ByRef Sqlreader As SqlClient.SqlDataReader, parent As IObjectBase) As Boolean Implements IChild.fill
        ' As in FetchMe, the ArticleID filter is used only when no reader is open yet.
        Return FetchMe(Sqlreader, "ArticleID=" & parent.ID, False)
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' The image and the connection are released only on an explicit Dispose, not from
            ' finalization.
            If disposing Then
                If mImage IsNot Nothing Then mImage.Dispose()
                If mSqlCon IsNot Nothing Then mSqlCon.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Suppresses finalization, since the managed resources are already released.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
