' Maps one row of the ArticleGroup2s table to an editable object built on ObjectBase, filling in
' the base class's init, fetch, save, delete and clear hooks with hand-written SQL. A fetch copies
' the columns into the private fields, resets the change state to View and revalidates. Setting
' Name also revalidates, and SaveMe refuses to write an object whose name is blank. The linked
' OrderLineRule is loaded lazily from the shared cache, and its IdChanged event marks the group as
' changed so that a new rule gets saved. Setting ArticleGroup2No to a number that already exists
' reloads the whole object from that row.
Imports PELLANOR

<ALTALIOClass("ID,Name,ArticleGroup2No", "Name", "Varegruppe2", "Varegrupper2")>
Public Class ArticleGroup2
    Inherits ObjectBase
    Implements ComponentModel.IDataErrorInfo, IComparable
    ''' <summary>
    ''' Shared rather than per instance, so listeners hear about saves of any ArticleGroup2. It is
    ''' raised at the end of each save that passes validation.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mArticleGroup2No As Integer

    Private mName As String
    Private mOrderLineRuleID As Integer
    ''' <summary>
    ''' Stays Nothing until the OrderLineRule property is first read. Until then, mOrderLineRuleID
    ''' alone holds the link.
    ''' </summary>
    Private mOrderLineRule As OrderLineRule

    ''' <summary>
    ''' Filled by ValidateMe, and empty means valid. It is exposed through IDataErrorInfo.Error and
    ''' appended to the exception that SaveMe throws.
    ''' </summary>
    Private mError As String

    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' Loads the row with this ID. When ID is 0 or no row matches, the object is initialized as a
    ''' new, empty group instead.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleGroup2ID=" & ID, True) Then
            Init()
        End If
    End Sub
    Public Sub New(Name As String)
        Init()
        Me.Name = Name
    End Sub
    ''' <summary>
    ''' Copy constructor that writes the fields directly, so no change events fire and no validation
    ''' runs, and the copy is simply marked valid. A nonzero rule ID gets its own OrderLineRule
    ''' copy. That copy is taken from the source's loaded rule, or from the cache when the source
    ''' never loaded one and the cache is defined. Otherwise the rule stays Nothing and loads lazily
    ''' later.
    ''' </summary>
    Public Sub New(Original As ArticleGroup2)
        mSqlId = "ArticleGroup2ID"
        mError = String.Empty
        mIsValid = True
        mID = Original.mID
        mName = Original.mName
        mArticleGroup2No = Original.mArticleGroup2No
        mOrderLineRuleID = Original.mOrderLineRuleID
        If mOrderLineRuleID > 0 Then
            If Original.mOrderLineRule IsNot Nothing Then
                mOrderLineRule = New OrderLineRule(Original.mOrderLineRule)
            ElseIf Cache(Of OrderLineRule).IsDefined Then
                mOrderLineRule = New OrderLineRule(Cache(Of OrderLineRule).GetID(mOrderLineRuleID))
            End If
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Integer, , 100, "Varegr.2 nr")>
    Public Property ArticleGroup2No As Integer
        Get
            Return mArticleGroup2No
        End Get
        Set(value As Integer)
            If mArticleGroup2No <> value Then
                ' A nonzero number that already exists loads that row into this object, replacing
                ' every field, and the setter returns without recording a change. For example,
                ' entering 12 while group 12 exists turns this object into group 12.
                If value <> 0 AndAlso FetchMe(Nothing, "ArticleGroup2No=" & value, True) Then
                    Return
                ElseIf value <> 0 AndAlso DenyCreate Then
                    Throw New ComponentModel.WarningException(GetClassName() & " ikke funnet")
                End If
                ChangeProperty(mArticleGroup2No, value)
                OnPropertyChange("ArticleGroup2No")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, , 100, "Varegr.2 navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Events and validation run only when ChangeProperty reports that the value actually
            ' changed.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Decimal, , 100, "Regel ID")>
    Public Property OrderLineRuleID As Integer
        Get
            ' Both directions go through the OrderLineRule object, which forces it to load.
            ' Setting the ID changes that object in place, and its IdChanged handler then marks
            ' this group for update.
            Return OrderLineRule.ID
        End Get
        Set(value As Integer)
            OrderLineRule.ID = value
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, , 100, "OrdreLinje Regel")>
    Public ReadOnly Property OrderLineRule As OrderLineRule
        Get
            ' The first read fetches the rule for mOrderLineRuleID from the cache and subscribes
            ' to its IdChanged event.
            If mOrderLineRule Is Nothing Then
                mOrderLineRule = Cache(Of OrderLineRule).GetID(mOrderLineRuleID)
                AddHandler mOrderLineRule.IdChanged, AddressOf LinkedPropertyIDChanged
            End If
            Return mOrderLineRule
        End Get
    End Property

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        ' The row is deleted by primary key through a parameter. The shared connection is opened
        ' if it is closed and is closed again in Finally whatever the outcome.
        SqlCmd.Parameters.AddWithValue("ArticleGroup2ID", mID)
        SqlCmd.CommandText = "Delete from ArticleGroup2s where ArticleGroup2ID=@ArticleGroup2ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, such as another table still
            ' referencing this group. It becomes a warning naming the group and the table taken
            ' from the message, and other SQL errors are rethrown unchanged.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader, this builds the SELECT with the caller's filter appended as raw SQL and
    ''' opens a reader that closes the connection when it is closed. With a reader, it only reads
    ''' the next row. The column order in the SELECT matches the ordinal reads below. When no row is
    ''' left, the reader is closed and the function returns False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ArticleGroup2ID, Name, OrderLineRuleID, ArticleGroup2No from ArticleGroup2s"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim IdChanged As Boolean
            ' OnIdChanged fires only when the row's ID differs from the current one. It fires
            ' going from 0 to 5 on a first fetch, but not when row 5 is fetched again.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            mOrderLineRuleID = ObjectBase.IsNull(SqlReader(2), 0)
            mArticleGroup2No = ObjectBase.IsNull(SqlReader(3), 0)
            ' Callers that read several rows pass CloseReader as False so the reader stays open
            ' between calls.
            If CloseReader Then SqlReader.Close()
            ' An already loaded rule is moved to the new ID rather than replaced, which keeps the
            ' IdChanged subscription. Its handler can mark the group changed, which is why View
            ' state and IsChanged False are set only after this step.
            If mOrderLineRule IsNot Nothing Then
                mOrderLineRule.ID = mOrderLineRuleID
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.View)
            SetIsChanged(False)
            ValidateMe()
            If IdChanged Then OnIdChanged()
            OnPropertyChange()
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' An invalid object is never written, and the warning thrown instead carries mError.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
            ' ISNullIDDB chooses the value from the loaded rule object if there is one, otherwise
            ' from mOrderLineRuleID.
            SqlCmd.Parameters.AddWithValue("OrderLineRuleID", ISNullIDDB(mOrderLineRule, mOrderLineRuleID))
            SqlCmd.Parameters.AddWithValue("ArticleGroup2No", mArticleGroup2No)

            ' ID 0 means the row does not exist yet. The OUTPUT clause returns the new identity,
            ' which becomes mID and fires the ID change events.
            If mID = 0 Then 'nytt element
                SqlCmd.CommandText = "Insert into ArticleGroup2s (Name, OrderLineRuleID, ArticleGroup2No) output inserted.ArticleGroup2ID " &
                       "Values (@Name, @OrderLineRuleID, @ArticleGroup2No)"
                ChangeProperty(mID, System.Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else 'eksisterende element
                SqlCmd.Parameters.AddWithValue("ArticleGroup2ID", mID)
                ' The update matches on the primary key alone, with no row version compared.
                SqlCmd.CommandText = "Update ArticleGroup2s set " &
                       "Name=@Name, OrderLineRuleID=@OrderLineRuleID, ArticleGroup2No=@ArticleGroup2No " &
                       "where ArticleGroup2ID=@ArticleGroup2ID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Varegruppen er ikke gyldig" & vbCrLf & mError)
        End If
        ' Exceptions from listeners are swallowed so that a failing handler cannot turn a
        ' completed save into an error.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Non-empty Name is the only rule. The outcome is kept both in mError and through
        ' SetIsValid.
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        ' Sets the key column name used by the base class. Starting with an empty name means a new
        ' group is invalid until it is named.
        mSqlId = "ArticleGroup2ID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Blanks the data fields but does not touch mID here. A loaded rule object is cleared in
        ' place, so its event subscription survives.
        mName = String.Empty
        mOrderLineRuleID = 0
        mArticleGroup2No = 0
        If mOrderLineRule IsNot Nothing Then
            mOrderLineRule.Clear()
        End If

        ValidateMe()
    End Sub

    Public ReadOnly Property [Error] As String Implements ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
        Get
            ' There are no per-column messages, and all validation is reported through Error.
            Return ""
        End Get
    End Property

#Region "Static, shared and operators"
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        'Konverter til ditt eget objekt, obj.*
        Return mName.CompareTo(CType(obj, ArticleGroup2).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region

    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        ' Runs when the linked rule's ID changes and flags the group for update so the new rule ID
        ' is saved.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Update)
    End Sub
End Class
