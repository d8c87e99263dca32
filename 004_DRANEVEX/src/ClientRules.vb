' Holds one import rule from the ClientRules table: an optional main group, an optional article,
' and two flags named for not importing price and purchase price. HasRule decides whether the rule
' covers a given article. Group and article are kept both as IDs read by FetchMe and as lazily
' built child objects whose IdChanged events mark the rule changed. ValidateMe checks no
' condition, so a rule is valid from InitMe on and SaveMe accepts any combination.
Imports System.ComponentModel

<PELLANOR.ALTALIOClassAttribute("ArticleGroup,Article,DoNotImportPrice,DoNotImportPurchasePrice", "ID")>
Public Class ClientRules
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Created on first access of ArticleGroup; until then mArticleGroupID alone holds the group.
    ''' </summary>
    Private mArticleGroup As DRANEVEX.MainGroup
    Private mArticleGroupID As Integer
    ''' <summary>
    ''' Created on first access of Article; until then mArticleID alone holds the article.
    ''' </summary>
    Private mArticle As DRANEVEX.Article
    Private mArticleID As Integer
    Private mDoNotImportPrice As Boolean
    Private mDoNotImportPurchasePrice As Boolean
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse FetchMe(Nothing, "ClientRuleID=" & CStr(ID), True) = False Then
            MyBase.Init()
        End If
    End Sub

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectX, "", 100, "Varegruppe")>
    Public ReadOnly Property ArticleGroup() As DRANEVEX.MainGroup
        Get
            ' Built from the stored ID with DenyCreate set, and its IdChanged is wired to
            ' ChildrenIdChanged so a new ID on the child marks this rule changed.
            If mArticleGroup Is Nothing Then
                mArticleGroup = New DRANEVEX.MainGroup(mArticleGroupID)
                mArticleGroup.SetDenyCreate(True)
                AddHandler mArticleGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticleGroup
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectX, "", 100, "Vare")>
    Public ReadOnly Property Article() As DRANEVEX.Article
        Get
            ' Built the same way as the group, sharing the same change handler.
            If mArticle Is Nothing Then
                mArticle = New DRANEVEX.Article(mArticleID)
                mArticle.SetDenyCreate(True)
                AddHandler mArticle.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticle
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 100, "Ikke imp. utpris")>
    Public Property DoNotImportPrice() As Boolean
        Get
            Return mDoNotImportPrice
        End Get
        Set(value As Boolean)
            ' The flags only record the change; no validation depends on them.
            If MyBase.ChangeProperty(mDoNotImportPrice, value) Then
                MyBase.OnPropertyChange("DoNotImportPrice")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 100, "Ikke imp. kjøpspris")>
    Public Property DoNotImportPurchasePrice() As Boolean
        Get
            Return mDoNotImportPurchasePrice
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(mDoNotImportPurchasePrice, value) Then
                MyBase.OnPropertyChange("DoNotImportPurchasePrice")

            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("ClientRuleID", mID)
        cmd.CommandText = "delete from ClientRules where ClientRuleID=@ClientRuleID"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' Error number 547 becomes the foreign-key warning; the rule has no name, so mID is
            ' shown in its place.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand

            cmd.CommandText = "Select ClientRuleID, ArticleGroupID, ArticleID, DoNotImportPrice, DoNotImportPurchasePrice from ClientRules"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If

            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = CInt(SqlReader.Item(0))
            ' A null group or article ID is read as 0.
            mArticleGroupID = CType(IsNull(SqlReader.Item(1), 0), Integer)
            mArticleID = CType(IsNull(SqlReader.Item(2), 0), Integer)
            mDoNotImportPrice = CType(IsNull(SqlReader.Item(3), False), Boolean)
            mDoNotImportPurchasePrice = CType(IsNull(SqlReader.Item(4), False), Boolean)

            If CloseReader = True Then
                SqlReader.Close()
            End If

            ' Children already created are pointed at the newly read IDs so they do not keep the
            ' previous rule's values; if that raises their IdChanged, ChildrenIdChanged marks the
            ' rule changed, and the state reset below then overrides it.
            If mArticleGroup IsNot Nothing Then
                mArticleGroup.ID = mArticleGroupID
            End If

            If mArticle IsNot Nothing Then
                mArticle.ID = mArticleID
            End If
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.stateUnchanged)
            MyBase.SetIsChanged(False)
            ValidateMe()
            ' IdChanged is raised on every successful fetch, whether or not the ID differs.
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row left the reader is closed and the fields stay as they were.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "ClientRuleID"
        ' ValidateMe clears mError and marks the new rule valid straight away.
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mArticleGroupID = 0
        mArticleID = 0
        ' Children are cleared in place rather than dropped, so their IdChanged handlers stay
        ' attached.
        If mArticleGroup IsNot Nothing Then
            mArticleGroup.Clear()
        End If
        If mArticle IsNot Nothing Then
            mArticle.Clear()
        End If
        mDoNotImportPrice = False
        mDoNotImportPurchasePrice = False
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then
                MyBase.SqlCon.Open()
            End If

            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            ' Both the child object and the stored ID go to IsNullIDDB, because the child may have
            ' changed after the fetch while mArticleGroupID still holds the fetched value.
            cmd.Parameters.AddWithValue("ArticleGroupID", IsNullIDDB(mArticleGroup, mArticleGroupID))
            cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))
            cmd.Parameters.AddWithValue("DoNotImportPrice", mDoNotImportPrice)
            cmd.Parameters.AddWithValue("DoNotImportPurchasePrice", mDoNotImportPurchasePrice)
            If mID = 0 Then
                cmd.CommandText = "Insert into ClientRules (ArticleGroupID, ArticleID, DoNotImportPrice, DoNotImportPurchasePrice) output inserted.ClientRuleID Values (@ArticleGroupID, @ArticleID, @DoNotImportPrice, @DoNotImportPurchasePrice)"

                ' OUTPUT inserted.ClientRuleID hands the new identity to ExecuteScalar, which
                ' becomes this rule's ID.
                Me.ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))

                MyBase.OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ClientRuleID", mID)
                cmd.CommandText = "Update ClientRules set ArticleGroupID=@ArticleGroupID, ArticleID=@ArticleID, DoNotImportPrice=@DoNotImportPrice, DoNotImportPurchasePrice=@DoNotImportPurchasePrice where ClientRuleID=@ClientRuleID"
                cmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()

        Else
            ' Reached only when IsValid is false; the message includes mError.
            Throw New ComponentModel.WarningException("Klientregelen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Private Sub ValidateMe()
        ' No condition is checked: mError is cleared and the rule is always marked valid.
        mError = String.Empty
        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' A child's new ID is a change to the rule itself, so this handler flags the rule changed,
    ''' revalidates and raises a property change with an empty name, as FetchMe does.
    ''' </summary>
    Protected Sub ChildrenIdChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.stateChanged)
        ValidateMe()
        MyBase.OnPropertyChange(String.Empty)
    End Sub

#Region "IDataErrorInfo Members"

    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Both tests must pass, and a group or article ID of 0 from ISNullID matches anything; e.g.
    ''' group 3 with article 0 covers every article whose MainGroup.ID is 3, while group 0 with
    ''' article 42 covers only article 42. OrElse skips Article.MainGroup when the group ID is 0.
    ''' </summary>
    Public Function HasRule(Article As Article) As Boolean
        If ISNullID(mArticleGroup, mArticleGroupID) = 0 OrElse Article.MainGroup.ID = ISNullID(mArticleGroup, mArticleGroupID) Then
            If ISNullID(mArticle, mArticleID) = 0 OrElse Article.ID = ISNullID(mArticle, mArticleID) Then
                Return True
            End If
        End If
        Return False
    End Function
End Class
