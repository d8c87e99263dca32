' Stores one employee's favourite article as a row in FavouriteArticles and exposes its validation
' through IDataErrorInfo. Loading, saving and deleting follow the ObjectBase pattern of FetchMe,
' SaveMe and DeleteMe on the shared SqlCon connection, and the constructor falls back to Init when
' nothing is loaded. Employee and Article are built lazily from the stored IDs, and their
' IdChanged events reach ChildrenIdChanged, which revalidates the record and marks it changed.
' ValidateMe runs after every load, init, clear and relink, so IsValid and the Error text are
' current before SaveMe checks them.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("Employee,Article.ArticleNo,Article.Name")>
Public Class FavouriteArticle
    Inherits ObjectBase
    Implements IDataErrorInfo

    <ALTALIOAttribute(PropertyType.LINK, "", 100, "Ansatt")>
    ReadOnly Property Employee As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeId)
                mEmployee.SetDenyCreate(True)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property
    Private mEmployee As Employee
    Private mEmployeeId As Integer

    <ALTALIOAttribute(PropertyType.LINK, "", 100, "Vare")>
    ReadOnly Property Article As Article
        Get
            ' Follows the same lazy pattern as Employee: it is built from mArticleID on first read
            ' and wired to ChildrenIdChanged.
            If (mArticle Is Nothing) Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
                AddHandler mArticle.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticle
        End Get
    End Property
    Private mArticle As Article
    Private mArticleID As Integer
    Private mError As String

    Sub New()
        MyBase.Init()
    End Sub
    Sub New(ID As Integer)
        ' An ID of 0 skips the query and starts a new record, because OrElse keeps FetchMe from
        ' running in that case.
        If ID = 0 OrElse (Not FetchMe(Nothing, "FavouriteArticleId=" & ID, True)) Then
            MyBase.Init()
        End If
    End Sub


    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("FavouriteArticleId", mID)
        cmd.CommandText = "delete from FavouriteArticles where FavouriteArticleId=@FavouriteArticleId"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' A constraint conflict (547) is reported with the article's name, which creates
                ' the Article object if it has not been read yet. Other SQL errors are rethrown.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Article.Name, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select FavouriteArticleId, EmployeeId, ArticleID from FavouriteArticles"
            If Filter <> "" Then
                cmd.CommandText = cmd.CommandText & " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        End If

        If SqlReader.Read Then
            ' IdChanged is raised further down on every successful read, whether or not the ID
            ' differs.
            mID = SqlReader.Item(0)
            ' NULL link columns become 0, meaning no link.
            mEmployeeId = IsNull(SqlReader.Item(1), 0)
            mArticleID = IsNull(SqlReader.Item(2), 0)
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Only linked objects that already exist are repointed, and ones not yet created pick
            ' up the new IDs when first read. State is reset to OK and unchanged only after this
            ' step, so the row loads as unchanged even if repointing triggers ChildrenIdChanged.
            If Not mEmployee Is Nothing Then
                mEmployee.ID = mEmployeeId
            End If

            If Not mArticle Is Nothing Then
                mArticle.ID = mArticleID
            End If

            SetObjectState(IObjectBase.ObjectStateEnum.ObjectOK)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If


    End Function
    Protected Overrides Sub InitMe()
        mSqlId = "FavouriteArticleId"
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mEmployeeId = 0
        mArticleID = 0
        If Not Employee Is Nothing Then
            mEmployee.Clear()
        End If
        If Not mArticle Is Nothing Then
            mArticle.Clear()
        End If
        ValidateMe()
    End Sub
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("EmployeeId", ObjectBase.IsNullIDDB(mEmployee, mEmployeeId))
            cmd.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleID))
            If mID = 0 Then
                ' OUTPUT inserted.FavouriteArticleId returns the new key through ExecuteScalar.
                cmd.CommandText = "Insert into FavouriteArticles (EmployeeId, ArticleID) output inserted.FavouriteArticleId Values (@EmployeeId, @ArticleID)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("FavouriteArticleId", mID)
                cmd.CommandText = "Update FavouriteArticles set EmployeeId=@EmployeeId, ArticleID=@ArticleID where FavouriteArticleId=@FavouriteArticleId"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' mError carries the text from ValidateMe, so the warning says what is missing.
            Throw New WarningException("Favorittvaren er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

#Region " IDataErrorInfo "

    ''' <summary>
    ''' Only the article is required: a record with article ID 0 is invalid, while an employee ID of
    ''' 0 still passes.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty
        If ISNullID(mArticle, mArticleID) = 0 Then
            mError = "Du må angi en vare"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    ''' <summary>
    ''' Runs when a linked employee or article takes another ID. OnPropertyChange with an empty name
    ''' signals that every property may have changed.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.ObjectChanged)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

#Region " IDataErrorInfo "

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column messages are produced: every column gets an empty string, and the record-level
    ''' text is available only through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim s As String = String.Empty
            Return s
        End Get
    End Property

#End Region


#End Region


End Class
