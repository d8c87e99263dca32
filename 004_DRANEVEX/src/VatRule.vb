' Stores a VAT type rule for SQL Server table VatRules and finds the rules that apply to a
' customer or an article. Each rule can be narrowed by customer, customer group, article group and
' article, where an ID of 0 means any. Each reference is kept as a raw ID from the row plus an
' object built from it on first use. A change to a referenced object's ID marks the rule modified
' through ChildrenIdChanged. Rows are loaded by FetchMe and written by SaveMe, which inserts when
' mID is 0 and updates otherwise.
Option Explicit On
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient

<ALTALIOClassAttribute("CustomerGroup,Customer.CustomerNo,Customer.Name,ArticleGroup,Article.ArticleNo,Article.Name,VatType")> _
Public Class VatRule
   Inherits ObjectBase
   Implements IDataErrorInfo

#Region "Declaratioins"
   ''' <summary>
   ''' Each reference has two fields: the object, which stays Nothing until its property is first
   ''' read, and the ID read from the row, with 0 for a NULL column.
   ''' </summary>
   Private mCustomerGroup As CustomerGroup
   Private mCustomerGroupID As Integer
   Private mCustomer As Customer
   Private mCustomerID As Integer
   Private mArticleGroup As MainGroup
   Private mArticleGroupID As Integer
   Private mArticle As Article
   Private mArticleID As Integer
   ''' <summary>
   ''' Validation text returned by Error and appended to the warning in SaveMe; ValidateMe resets it
   ''' on every run.
   ''' </summary>
   Private mError As String
   Private mVatType As VatType
#End Region

#Region "Constructors"
   Public Sub New()
      MyBase.Init()
   End Sub

   Public Sub New(ByVal ID As Integer)
      ' An ID of 0 skips the database, and a failed fetch also falls back to Init, so the object
      ' starts as a new, empty rule either way.
      If ID = 0 OrElse Not FetchMe(ID) Then MyBase.Init()
   End Sub
#End Region

#Region "Referanser"
   <ALTALIOAttribute(PropertyType.OBJECT, "", 100, "Kunde")> _
   Public ReadOnly Property Customer() As Customer
      Get
         ' The object is built from the stored ID only on first access, so reading rules never
         ' loads customers that nobody asks for.
         If mCustomer Is Nothing Then
            mCustomer = New Customer(mCustomerID)
            mCustomer.SetDenyCreate(True)
            ' Subscribing here lets ChildrenIdChanged mark this rule modified when the referenced
            ' object's ID is changed through this property.
            AddHandler mCustomer.IdChanged, AddressOf ChildrenIdChanged
         End If
         Return mCustomer
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.OBJECT, "", 100, "Kundegruppe")> _
   Public ReadOnly Property CustomerGroup() As CustomerGroup
      Get
         If mCustomerGroup Is Nothing Then
            mCustomerGroup = New CustomerGroup(mCustomerGroupID)
            mCustomerGroup.SetDenyCreate(True)
            AddHandler mCustomerGroup.IdChanged, AddressOf ChildrenIdChanged
         End If
         Return mCustomerGroup
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.OBJECT, "", 100, "Varegruppe")> _
   Public ReadOnly Property ArticleGroup() As MainGroup
      Get
         If mArticleGroup Is Nothing Then
            mArticleGroup = New MainGroup(mArticleGroupID)
            mArticleGroup.SetDenyCreate(True)
            AddHandler mArticleGroup.IdChanged, AddressOf ChildrenIdChanged
         End If
         Return mArticleGroup
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.OBJECT, "", 100, "Vare")> _
   Public ReadOnly Property Article() As Article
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

#Region "Properties"
   <ALTALIOAttribute(PropertyType.NORMAL, "", 100, "Mvatype")> _
   Public Property VatType() As VatType
      Get
         Return mVatType
      End Get
      Set(ByVal value As VatType)
         ' OnPropertyChange is raised only when ChangeProperty reports a change, so assigning the
         ' same VatType raises nothing.
         If ChangeProperty(mVatType, value) Then OnPropertyChange("VatType")
      End Set
   End Property
#End Region

#Region "Me methods"
   Protected Overrides Sub DeleteMe()
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim cmdDelete As SqlCommand = SqlCon.CreateCommand
      cmdDelete.Parameters.AddWithValue("VatRuleId", mID)
      cmdDelete.CommandText = "delete from VatRules where VatRuleId=@VatRuleId"
      Try
         cmdDelete.ExecuteNonQuery()
      Catch sqlError As SqlException
         ' SQL Server error 547 is a constraint conflict, such as a row in another table still
         ' pointing at this rule; it becomes a WarningException naming that table, and every other
         ' SqlException is rethrown unchanged.
         If sqlError.Number = 547 Then 'ref
            Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Me.Customer.CustomerNo, Database.GetTableNameFromError(sqlError.Message)))
         Else
            Throw
         End If
      Finally
         ' Runs on success and on failure, so the shared connection is closed after each delete.
         SqlCon.Close()
      End Try
   End Sub

   Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
      ' With no reader passed in, one is opened here over all matching rows; a caller that passes
      ' the reader back in ByRef reads the next row on each call.
      If SqlReader Is Nothing Then
         Dim cmd As SqlCommand = SqlCon.CreateCommand
         cmd.CommandText = "Select VatRuleId, CustomerID, VatType, CustomerGroupID, ArticleGroupID, ArticleID " & _
                     "from VatRules"
         ' The filter is appended as raw SQL text after WHERE, for example "VatRuleId=7".
         If Filter <> "" Then cmd.CommandText += " where " & Filter
         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
         ' CloseConnection makes closing the reader also close SqlCon.
         SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      End If

      If SqlReader.Read() Then
         mID = CType(SqlReader(0), Int32)
         mCustomerID = CType(IsNull(SqlReader(1), 0), Int32)
         ' The ordinals 0 to 5 follow the column order of the SELECT above; a NULL VatType becomes
         ' 0 before the cast to the enum.
         mVatType = CType(CType(IsNull(SqlReader(2), 0), Int32), VatType)
         mCustomerGroupID = CType(IsNull(SqlReader(3), 0), Int32)
         mArticleGroupID = CType(IsNull(SqlReader(4), 0), Int32)
         mArticleID = CType(IsNull(SqlReader(5), 0), Int32)

         ' With CloseReader False the reader stays open so later calls can read the following
         ' rows.
         If CloseReader Then SqlReader.Close()

         ' References that were already loaded are pointed at the new IDs; this runs before the
         ' state reset below, so any change flags set through ChildrenIdChanged are cleared again.
         If Not mCustomer Is Nothing Then mCustomer.ID = mCustomerID
         If Not mCustomerGroup Is Nothing Then mCustomerGroup.ID = mCustomerGroupID
         If Not mArticleGroup Is Nothing Then mArticleGroup.ID = mArticleGroupID
         If Not mArticle Is Nothing Then mArticle.ID = mArticleID

         SetObjectState(IObjectBase.ObjectStateEnum.fetched)
         SetIsChanged(False)
         ValidateMe()
         OnIdChanged()

         ' An empty property name tells listeners that all properties may have changed.
         OnPropertyChange(String.Empty)
         Return True
      Else
         SqlReader.Close()
         ' Reaching the end of the rows closes the reader, which with CloseConnection also closes
         ' the connection.
         Return False
      End If
   End Function

   Protected Overrides Sub InitMe()
      MyBase.mSqlId = "VatRuleId"
      ValidateMe()
   End Sub

   Protected Overrides Sub ClearMe()
      mCustomerID = 0
      mCustomerGroupID = 0
      mVatType = DRANEVEX.VatType.Normal
      mArticleGroupID = 0
      mArticleID = 0
      ' Loaded reference objects are cleared rather than discarded, so they keep the IdChanged
      ' handlers added by the properties.
      If Not mCustomer Is Nothing Then mCustomer.Clear()
      If Not mCustomerGroup Is Nothing Then mCustomerGroup.Clear()
      If Not mArticleGroup Is Nothing Then mArticleGroup.Clear()
      If Not mArticle Is Nothing Then mArticle.Clear()
      ValidateMe()
   End Sub

   Protected Overrides Sub SaveMe()
      If IsValid Then
         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

         Dim cmdInsert As SqlCommand = SqlCon.CreateCommand
         cmdInsert.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
         cmdInsert.Parameters.AddWithValue("VatType", mVatType)
         cmdInsert.Parameters.AddWithValue("CustomerGroupID", IsNullIDDB(mCustomerGroup, mCustomerGroupID))
         cmdInsert.Parameters.AddWithValue("ArticleGroupID", IsNullIDDB(mArticleGroup, mArticleGroupID))
         cmdInsert.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))

         If mID = 0 Then
            cmdInsert.CommandText = "Insert into VatRules (CustomerID, VatType, CustomerGroupID, ArticleGroupID, ArticleID) output inserted.VatRuleId " & _
                                    "Values (@CustomerID, @VatType, @CustomerGroupID, @ArticleGroupID, @ArticleID)"
            ' The INSERT returns the new key through OUTPUT inserted.VatRuleId, so ExecuteScalar
            ' gives the ID without a second query, and OnIdChanged tells listeners the rule now
            ' has an identity.
            ChangeProperty(mID, Convert.ToInt32(cmdInsert.ExecuteScalar()))
            OnIdChanged()
         Else
            ' The key parameter is added only on this branch, because the INSERT has no VatRuleId
            ' placeholder.
            cmdInsert.Parameters.AddWithValue("VatRuleId", mID)
            cmdInsert.CommandText = "Update VatRules set CustomerID=@CustomerID, VatType=@VatType, CustomerGroupID=@CustomerGroupID, ArticleGroupID=@ArticleGroupID, " & _
                                    "ArticleID=@ArticleID  where VatRuleId=@VatRuleId"
            cmdInsert.ExecuteNonQuery()
         End If

         SqlCon.Close()
      Else
         Throw New ComponentModel.WarningException("Mvaregelen er ikke gyldig" & vbCrLf & mError)
      End If
   End Sub

   Private Sub ValidateMe()
      ' No check adds text to mError yet, so every run marks the rule valid.
      mError = String.Empty

      If mError = String.Empty Then
         SetIsValid(True)
      Else
         SetIsValid(False)
      End If
   End Sub

   Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
      SetIsChanged(True)
      SetObjectState(IObjectBase.ObjectStateEnum.modified)
      ValidateMe()
      OnPropertyChange(String.Empty)
   End Sub
#End Region

#Region "IDataErrorInfo"
   Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
      Get
         Return mError
      End Get
   End Property

   Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
      Get
         Return String.Empty
      End Get
   End Property
#End Region

   Public Function HasRule(ByVal Article As Article) As Boolean
      ' A rule matches an article when each of its article group and article IDs is 0 or equal to
      ' the article's value. Example: group 5 with article 0 matches any article whose
      ' MainGroup.ID is 5, and 0 with 0 matches every article.
      If (ISNullID(mArticleGroup, mArticleGroupID) = 0 OrElse Article.MainGroup.ID = ISNullID(mArticleGroup, mArticleGroupID)) AndAlso _
         (ISNullID(mArticle, mArticleID) = 0 OrElse Article.ID = ISNullID(mArticle, mArticleID)) Then
         Return True
      Else
         Return False
      End If
   End Function

   Public Shared Function GetRules(ByVal rules As SmartList(Of VatRule), ByVal customer As Customer) As SmartList(Of VatRule)

      ' An empty input is returned as the same instance instead of a new list.
      If rules.Count = 0 Then Return rules

      Dim StdRules As New SmartList(Of VatRule)
      For Each rule As VatRule In rules
         ' The stored ID fields are compared, not the reference objects. Example: customer 12 in
         ' group 3 keeps rules with customer/group 0/0, 12/0 and 0/3, but drops 7/0.
         If (rule.mCustomerID = 0 OrElse rule.mCustomerID = customer.ID) AndAlso _
            (rule.mCustomerGroupID = 0 OrElse rule.mCustomerGroupID = customer.CustomerGroup.ID) Then
            StdRules.Add(rule)
         End If
      Next

      Return StdRules
   End Function
End Class
