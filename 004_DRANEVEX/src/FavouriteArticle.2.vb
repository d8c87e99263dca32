''' <summary>
''' Records that an employee has marked an article as a favourite, stored in the FavouriteArticles
''' table through the base class's fetch, save, delete and clear hooks. Validation requires only an
''' article. Its message is kept in mError, exposed through IDataErrorInfo.Error and appended to the
''' warning SaveMe throws for an invalid record. Linked Employee and Article objects are created
''' lazily from the stored IDs, and their IdChanged events rerun validation and mark this record
''' dirty. FetchMe also pushes newly loaded IDs into linked objects that already exist.
''' </summary>
<PELLANOR.ALTALIOClassAttribute("Employee,Article.ArticleNo,Article.Name")> _
Public Class FavouriteArticle
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

#Region "Member Variables"
    Private mEmployee As Employee
    Private mEmployeeId As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    ''' <summary>
    ''' Empty when the record is valid; otherwise it holds the text ValidateMe produced.
    ''' </summary>
    Private mError As String
#End Region
#Region "Constructors"
    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' An ID of 0 skips the database query entirely and starts a new record.
        If ID = 0 OrElse Not FetchMe(Nothing, "FavouriteArticleId=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub
#End Region
#Region "Public Properties"
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.HasOne, "", 100, "Ansatt")> Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                ' Created on first read from the stored ID and subscribed, so choosing a different
                ' employee revalidates this record and marks it dirty.
                mEmployee = New Employee(mEmployeeId)
                mEmployee.SetDenyCreate(True)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.HasOne, "", 100, "Vare")> Public ReadOnly Property Article() As Article
        Get
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
                AddHandler mArticle.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticle
        End Get
    End Property
#End Region
#Region "Methods"
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("FavouriteArticleId", mID)
        cmd.CommandText = "delete from FavouriteArticles where FavouriteArticleId=@FavouriteArticleId"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' Error 547 is reported as a warning that names the article; reading Article here
                ' loads the linked article if it was not loaded yet.
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Article.Name, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, _
                               ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            ' No DataReader, make one
            Dim mSqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            mSqlCom.CommandText = "Select FavouriteArticleId, EmployeeId, ArticleID from FavouriteArticles"
            If Filter <> "" Then
                mSqlCom.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Because of CloseConnection, closing the reader closes the connection too.
            SqlReader = mSqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' With CloseReader False a shared reader is left open for the caller to read further rows.
        If SqlReader.Read Then
            mID = CInt(SqlReader(0))
            ' NULL keys become 0.
            mEmployeeId = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(1), 0))
            mArticleID = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(2), 0))
            If CloseReader = True Then SqlReader.Close()
            ' Linked objects that already exist are given the loaded IDs so they match the fields;
            ' objects not yet created are built from the fields on first access.
            If Not mEmployee Is Nothing Then mEmployee.ID = mEmployeeId
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.osClean)
            SetIsChanged(False)
            ' Validation runs after loading, so a row without an article loads as invalid and
            ' cannot be saved until an article is set.
            ValidateMe()
            ' OnIdChanged is raised on every successful read, whether or not the ID differs.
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
        ' Validating here sets the validity of a new, empty record before anything is assigned.
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Assigning Nothing to an Integer stores 0.
        mEmployeeId = Nothing
        mArticleID = Nothing
        ' The test goes through the Employee property, which creates the linked employee when none
        ' exists, so an employee object is always present and cleared.
        If Employee IsNot Nothing Then mEmployee.Clear()
        If mArticle IsNot Nothing Then mArticle.Clear()
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim mSqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            mSqlCom.Parameters.AddWithValue("EmployeeId", PELLANOR.ObjectBase.IsNullIDDB(mEmployee, mEmployeeId))
            mSqlCom.Parameters.AddWithValue("ArticleID", PELLANOR.ObjectBase.IsNullIDDB(mArticle, mArticleID))
            ' An ID of 0 means the record was not saved yet; the OUTPUT clause returns the new
            ' key, which becomes mID.
            If mID = 0 Then
                mSqlCom.CommandText = "Insert into FavouriteArticles (EmployeeId, ArticleID)" & _
                                 " output inserted.FavouriteArticleId Values (@EmployeeId, @ArticleID)"
                ChangeProperty(mID, Convert.ToInt32(mSqlCom.ExecuteScalar()))
                OnIdChanged()
            Else
                mSqlCom.Parameters.AddWithValue("FavouriteArticleId", mID)
                mSqlCom.CommandText = "Update FavouriteArticles set EmployeeId=@EmployeeId, ArticleID=@ArticleID where FavouriteArticleId=@FavouriteArticleId"
                mSqlCom.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' The warning carries the validation message on a second line.
            Throw New System.ComponentModel.WarningException("Favorittvaren er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Private Sub ValidateMe()
        mError = String.Empty
        ' Only the article is checked; a favourite without an employee still passes.
        If PELLANOR.ObjectBase.ISNullID(mArticle, mArticleID) = 0 Then
            mError = "Du må angi en vare"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Sub ChildrenIdChanged(ByVal sender As System.Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ValidateMe()
        ' A linked ID change marks the record changed and dirty, and the empty name signals that
        ' all properties may have changed.
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.osDirty)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
#End Region
#Region "ErrorClass members"
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; every column name gets an empty string.
            Return String.Empty
        End Get
    End Property
#End Region
End Class
