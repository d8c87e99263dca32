' Maps an optional customer, customer group, article group and article to a VatType, stored in the
' VatRules table through the ObjectBase overrides. Each link is kept as a stored id plus an object
' that is created on first access. A link id of 0 leaves that dimension unrestricted. GetRules
' filters a rule list on the customer side and HasRule tests the article side, so together they
' decide which rules apply to one customer and article. Whenever a linked object's id changes,
' ChildrenIdChanged marks the rule as changed.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClass("CustomerGroup,Customer.CustomerNo,Customer.Name,ArticleGroup,Article.ArticleNo,Article.Name,VatType")>
Public Class VatRule
    Inherits ObjectBase
    Implements IDataErrorInfo
    ''' <summary>
    ''' Each link has an object field, which starts as Nothing, and an id field. FetchMe fills the
    ''' ids, and the properties below build the objects from them on demand.
    ''' </summary>
    Private mCustomerGroup As CustomerGroup
    Private mCustomerGroupID As Integer
    Private mCustomer As Customer
    Private mCustomerID As Integer
    Private mArticleGroup As MainGroup
    Private mArticleGroupID As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    Private mError As String
    Private mVatType As VatType

    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' A non-zero ID that finds its row ends the constructor without calling Init. An ID of 0, or
    ''' one with no matching row, falls through to Init instead.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID <> 0 Then
            If FetchMe(Nothing, "VatRuleID=" & ID, True) Then
                Exit Sub
            End If
        End If
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' On first access it creates the Customer from the stored id, sets SetDenyCreate(True) on it
    ''' and subscribes ChildrenIdChanged. After that, pointing the customer at another id marks this
    ''' rule changed. The three link properties below follow the same pattern.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Tab, translate:=100, Text:="Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID)
                mCustomer.SetDenyCreate(True)
                AddHandler mCustomer.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Tab, translate:=100, Text:="Kundegruppe")>
    Public ReadOnly Property CustomerGroup As CustomerGroup
        Get
            If mCustomerGroup Is Nothing Then
                mCustomerGroup = New CustomerGroup(mCustomerGroupID)
                mCustomerGroup.SetDenyCreate(True)
                AddHandler mCustomerGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mCustomerGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Tab, translate:=100, Text:="Varegruppe")>
    Public ReadOnly Property ArticleGroup As MainGroup
        Get
            If mArticleGroup Is Nothing Then
                mArticleGroup = New MainGroup(mArticleGroupID)
                mArticleGroup.SetDenyCreate(True)
                AddHandler mArticleGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticleGroup
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Tab, translate:=100, Text:="Vare")>
    Public ReadOnly Property Article As Article
        Get
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
                AddHandler mArticle.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticle
        End Get
    End Property


    <ALTALIOAttribute(translate:=100, Text:="Mvatype")>
    Public Property VatType As VatType
        Get
            Return mVatType
        End Get
        Set(value As VatType)
            If ChangeProperty(mVatType, value) Then
                OnPropertyChange("VatType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the connection if it is closed and always closes it in Finally. Error 547 becomes a
    ''' warning naming the customer number. Reading Customer here creates that object if it does not
    ''' exist yet.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("VatRuleId", mID)
        cmd.CommandText = "delete from VatRules where VatRuleId=@VatRuleId"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Customer.CustomerNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Column order must match the ordinal reads below, and null ids become 0. A missing reader is
    ''' created on the optional raw Filter and closes the connection when it is closed.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select VatRuleId, CustomerID, VatType, CustomerGroupID, ArticleGroupID, ArticleID from VatRules"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = 0 Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mCustomerID = IsNull(SqlReader(1), 0)
            mVatType = IsNull(SqlReader(2), 0)
            mCustomerGroupID = IsNull(SqlReader(3), 0)
            mArticleGroupID = IsNull(SqlReader(4), 0)
            mArticleID = IsNull(SqlReader(5), 0)
            If CloseReader Then SqlReader.Close()
            ' Linked objects that already exist are moved to the loaded ids so they match the new
            ' row. If that raises their IdChanged, the state and change flag set just after still
            ' leave the rule Found and unchanged.
            If mCustomer IsNot Nothing Then
                mCustomer.ID = mCustomerID
            End If
            If mCustomerGroup IsNot Nothing Then
                mCustomerGroup.ID = mCustomerGroupID
            End If
            If mArticleGroup IsNot Nothing Then
                mArticleGroup.ID = mArticleGroupID
            End If
            If mArticle IsNot Nothing Then
                mArticle.ID = mArticleID
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.Found)
            SetIsChanged(False)
            ' Validation, the id notification and a notification with an empty name run only after
            ' every field and linked object is updated.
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
        mSqlId = "VatRuleId"
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Existing linked objects are cleared in place rather than dropped, so their IdChanged
    ''' handlers stay attached. The rule ends with every link 0 and VatType Normal.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCustomerID = 0
        mCustomerGroupID = 0
        mVatType = VatType.Normal
        mArticleGroupID = 0
        mArticleID = 0

        If mCustomer IsNot Nothing Then
            mCustomer.Clear()
        End If
        If mCustomerGroup IsNot Nothing Then
            mCustomerGroup.Clear()
        End If
        If mArticleGroup IsNot Nothing Then
            mArticleGroup.Clear()
        End If
        If mArticle IsNot Nothing Then
            mArticle.Clear()
        End If
        ValidateMe()
    End Sub
    ''' <summary>
    ''' A rule that fails IsValid is refused with a WarningException. Otherwise each link parameter
    ''' comes from IsNullIDDB, given the object and the stored id. An id of 0 inserts and reads the
    ''' new id back through the OUTPUT clause, and any other id updates that row.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = 0 Then SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
            cmd.Parameters.AddWithValue("VatType", mVatType)
            cmd.Parameters.AddWithValue("CustomerGroupID", IsNullIDDB(mCustomerGroup, mCustomerGroupID))
            cmd.Parameters.AddWithValue("ArticleGroupID", IsNullIDDB(mArticleGroup, mArticleGroupID))
            cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))

            If mID = 0 Then
                cmd.CommandText = "Insert into VatRules (CustomerID, VatType, CustomerGroupID, ArticleGroupID, ArticleID) output inserted.VatRuleId Values (@CustomerID, @VatType, @CustomerGroupID, @ArticleGroupID, @ArticleID)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("VatRuleId", mID)
                cmd.CommandText = "Update VatRules set CustomerID=@CustomerID, VatType=@VatType, CustomerGroupID=@CustomerGroupID, ArticleGroupID=@ArticleGroupID, ArticleID=@ArticleID  where VatRuleId=@VatRuleId"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Mvaregelen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' mError is reset and no check adds to it, so every call sets IsValid to True.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Any id change in a linked object marks this rule changed, revalidates it and raises one
    ''' notification with an empty name.
    ''' </summary>
    Protected Sub ChildrenIdChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string, so no column is ever reported as having an error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Both article conditions must pass, and a link of 0 matches anything. A rule with article
    ''' group 5 and article 0 matches an article whose MainGroup.ID is 5, and rejects one in group
    ''' 7.
    ''' </summary>
    Public Function HasRule(Article As Article) As Boolean
        If ISNullID(mArticleGroup, mArticleGroupID) = 0 OrElse Article.MainGroup.ID = ISNullID(mArticleGroup, mArticleGroupID) Then
            If ISNullID(mArticle, mArticleID) = 0 OrElse Article.ID = ISNullID(mArticle, mArticleID) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads the raw id fields rather than the linked objects. An empty input is returned as the
    ''' same instance, and any other input yields a new list. A rule with customer 0 and group 3 is
    ''' kept for a customer in group 3 but not for one in group 4. OrElse reads
    ''' customer.CustomerGroup only when the rule's group id is non-zero.
    ''' </summary>
    Public Shared Function GetRules(rules As SmartList(Of VatRule), customer As Customer) As SmartList(Of VatRule)
        If rules.Count = 0 Then
            Return rules
        End If
        Dim list As New SmartList(Of VatRule)
        For Each rule In rules
            If (rule.mCustomerID = 0 OrElse rule.mCustomerID = customer.ID) Then
                If rule.mCustomerGroupID = 0 OrElse rule.mCustomerGroupID = customer.CustomerGroup.ID Then
                    list.Add(rule)
                End If
            End If
        Next
        Return list
    End Function
End Class
