' Represents one component of a composite article: a Components row linking a main article (the
' parent) to a component article with a count. It fills in ObjectBase's fetch, save, delete, init
' and clear hooks. Through IChild.Fill it can also be loaded row by row from a reader that the
' parent's loading code opened. The component article is loaded lazily, and any property change on
' it revalidates this component and marks it for update. Updates carry a RowVersion check, so
' saving over another user's change fails with a warning.
Imports PELLANOR

<ALTALIOClass("Article.ArticleNo,Article.Name,Count,CalculatedCost,Article.NetPrice", "ID", "Komponent", "Komponenter")>
Public Class Component
    Inherits ObjectBase
    Implements ComponentModel.IDataErrorInfo, IChild
    'Member kode start

    Private mParent As Article
    ''' <summary>
    ''' The parent ID read from the row, kept so the parent article need not be loaded. An attached
    ''' mParent object takes precedence wherever ISNullID or ISNullIDDB choose between the two.
    ''' </summary>
    Private mParentID As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    Private mCount As Decimal
    Private mError As String

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Not Fetch("ComponentID=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Creates a new component already attached to its parent article, which SaveMe requires.
    ''' </summary>
    Public Sub New(Parent As Article)
        mParent = Parent
        Init()
    End Sub
    'Member kode end

    'Property kode start
    <ALTALIOAttribute(PropertyType.String, , 100, "Vare")> _
    Public ReadOnly Property Article As Article
        Get
            ' The article is loaded on first access for mArticleID with SetDenyCreate(True). Every
            ' property change on it then runs ArticleChanged.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
                AddHandler mArticle.PropertyChanged, AddressOf ArticleChanged
            End If
            Return mArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, "0.######", 100, "Antall")>
    Public Property Count As Decimal
        Get
            Return mCount
        End Get
        Set(value As Decimal)
            If ChangeProperty(mCount, value) Then
                OnPropertyChange("Count")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.String, , 100, "Hovedvare")> _
    Public ReadOnly Property Parent As Article
        Get
            ' Builds the parent from mParentID on demand when the component was not constructed
            ' with one.
            If mParent Is Nothing Then
                mParent = New Article(mParentID)
            End If
            Return mParent
        End Get
    End Property

    'Property kode end
    'mehtod kode start

    Protected Overrides Sub DeleteMe()
        Try
            ' Opens its own connection through SqlManager instead of the shared SqlCon. Error 547,
            ' a SQL Server constraint conflict, becomes a warning naming the component's article
            ' number and the referencing table. Reading Article here may load the article.
            Using db As New SqlManager(False)
                Using cmd = db.CreateCommand("delete from Components where ComponentID=@ComponentID")
                    cmd.Parameters.AddWithValue("ComponentID", mID)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Article.ArticleNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same reader contract as ArticleGroup2. It builds the SELECT when no reader is
    ''' passed, and otherwise reads the next row from the caller's reader. RowVersion is stored for
    ''' the concurrency check in SaveMe.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ComponentID, MainArticleID, ArticleID, [Count], RowVersion from Components"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = ObjectBase.IsNull(SqlReader(1), String.Empty)
            mArticleID = ObjectBase.IsNull(SqlReader(2), 0)
            mCount = ObjectBase.IsNull(SqlReader(3), 0)
            mRowVersion = SqlReader(4)
            If CloseReader Then SqlReader.Close()
            ' A loaded article is moved to the new ID rather than replaced, keeping its
            ' PropertyChanged subscription.
            If mArticle IsNot Nothing Then
                mArticle.ID = mArticleID
            End If
            ' When a parent object is attached, its ID takes the place of the parent ID read from
            ' the row.
            If mParent IsNot Nothing Then
                If mParent.ID <> mParentID Then
                    mParentID = mParent.ID
                    SetIsChanged(True)
                    SetObjectState(IObjectBase.ObjectStateEnum.Update)
                End If
            End If
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.View)
            ValidateMe()
            ' OnIdChanged runs on every successful fetch, even when the ID did not change.
            OnIdChanged()
            OnPropertyChange()
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' The parent comes from the attached object or mParentID. A zero parent is rejected
            ' before any SQL runs.
            If ISNullID(mParent, mParentID) = 0 Then
                Throw New ComponentModel.WarningException("Komponenten er ikke knyttet til noe hovedartikkel!")
            End If


            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("MainArticleID", ISNullIDDB(mParent, mParentID))
            SqlCmd.Parameters.AddWithValue("ArticleID", ISNullIDDB(mArticle, mArticleID))
            SqlCmd.Parameters.AddWithValue("Count", mCount)
            If mID = 0 Then 'nytt element
                ' The insert returns two values, the new identity and its RowVersion, so they are
                ' read through a data reader rather than ExecuteScalar.
                SqlCmd.CommandText = "Insert into Components (MainArticleID, ArticleID, Count) output inserted.ComponentID, inserted.RowVersion " &
                       "Values (@MainArticleID, @ArticleID, @Count)"
                Using Reader = SqlCmd.ExecuteReader
                    Reader.Read()
                    ChangeProperty(mID, Reader.GetInt32(0))
                    mRowVersion = Reader.GetValue(1)
                End Using
                OnIdChanged()
            Else 'eksisterende element
                SqlCmd.Parameters.AddWithValue("ComponentID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                ' The WHERE clause matches only while the stored RowVersion equals the one last
                ' read or saved. On success, the OUTPUT clause returns the new version for the
                ' next save.
                SqlCmd.CommandText = "Update Components set " & _
                       "MainArticleID=@MainArticleID, ArticleID=@ArticleID, [Count]=@Count output inserted.RowVersion " & _
                       "where ComponentID=@ComponentID and RowVersion=@RowVersion"
                Dim Result = SqlCmd.ExecuteScalar
                ' No returned value means no row matched, because another user changed or deleted
                ' it. This path throws before the Close below, so the connection is closed here
                ' first.
                If Result Is Nothing Then
                    SqlCon.Close()
                    Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                Else
                    mRowVersion = Result
                End If

            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Komponenten er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        ' Sets the key column name. Validation then flags the missing article until one is chosen.
        mSqlId = "ComponentID"
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Resets the article and count but not the parent, so a cleared component stays attached
        ' to its main article.
        mArticleID = 0
        mCount = 0
        If mArticle IsNot Nothing Then
            mArticle.Clear()
        End If
        ValidateMe()
    End Sub

    Protected Sub ValidateMe()
        ' Enforces two rules: an article must be set, and it must not be the parent itself. The
        ' article is checked on the loaded object if there is one, otherwise on mArticleID. For
        ' example, parent 7 with article 7 gives the self-containment message, and parent 7 with
        ' article 0 gives the missing-article message.
        mError = String.Empty
        If mArticle Is Nothing Then
            If mArticleID = 0 Then
                mError = "Du må angi en artikkel"
            End If
        ElseIf mArticle.ID = 0 Then
            mError = "Du må angi en artikkel"
        End If
        If ISNullID(mParent, mParentID) = ISNullID(mArticle, mArticleID) Then
            mError &= vbCrLf & "En komponent kan ikke inneholde seg selv..."
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    'method kode end

    'Implements ComponentModel.IdataError start
    Public ReadOnly Property [Error] As String Implements ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
    'Implements ComponentModel.IDataError slutt

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.Fill
        ' IChild hook for loading a parent's components. It reads the next row from the shared
        ' reader without closing it, and the MainArticleID filter applies only when no reader is
        ' passed.
        Return FetchMe(Reader, "MainArticleID=" & Parent.ID, False)
    End Function

    Private Sub ArticleChanged(Sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Runs for any property change on the component article, including a reload to another ID,
        ' so validity and the Update state follow the article.
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Update)
        OnPropertyChange()
    End Sub
End Class
