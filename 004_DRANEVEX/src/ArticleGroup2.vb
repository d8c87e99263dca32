' Represents a second-level article group with a name, a number and an optional order line rule,
' stored in the ArticleGroup2s table. FetchMe fills the object from an ID or number lookup.
' Properties revalidate and flag changes as they are edited. SaveMe then inserts when the ID is 0
' and updates otherwise. The order line rule is taken lazily from Cache(Of OrderLineRule), and its
' IdChanged event marks the group modified. After each successful save the shared SharedSaved
' event notifies listeners, whichever instance saved.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,Name,ArticleGroup2No", "Name", "Varegruppe2", "Varegrupper2")>
Public Class ArticleGroup2
	Inherits ObjectBase
	Implements IDataErrorInfo, IComparable

	''' <summary>
	''' The event is shared, so one subscription hears saves of every ArticleGroup2 instance.
	''' </summary>
	Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

	Private mArticleGroup2No As Integer
	Private mName As String

	''' <summary>
	''' Lager en ny Varegruppe2
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		Init()
	End Sub

	''' <summary>
	'''  Laster inn Varegruppen som matcher filteret
	''' </summary>
	''' <param name="ID">ID på varegruppen du vil laste inn</param>
	Public Sub New(ByVal ID As Integer)
		If ID = 0 OrElse Not Fetch("ArticleGroup2ID=" & ID) Then Init()
	End Sub

	''' <summary>
	'''  Laster inn Varegruppen som matcher navnet
	''' </summary>
	''' <param name="Name">Navnet på varegruppen du vil laste inn</param>
	Public Sub New(ByVal Name As String)
		Init()
		' Setting Name after Init runs ValidateMe, so a blank name leaves the new group invalid.
		Me.Name = Name
	End Sub

	''' <summary>
	''' Copies state without calling Init. mSqlId is set directly to the same value InitMe derives
	''' from the type name.
	''' </summary>
	Public Sub New(ByVal Original As ArticleGroup2)
		mSqlId = "ArticleGroup2ID"
		mError = String.Empty
		mIsValid = True
		mID = Original.mID
		mName = Original.mName
		mArticleGroup2No = Original.mArticleGroup2No
		mOrderLineRuleID = Original.mOrderLineRuleID
		' A rule is copied only for a positive rule ID: from the original's rule object if it has
		' one, else from the cache when it is defined. Otherwise OrderLineRule creates it lazily
		' on first use.
		If mOrderLineRuleID > 0 Then
			If Not Original.mOrderLineRule Is Nothing Then
				mOrderLineRule = New OrderLineRule(Original.mOrderLineRule)
			ElseIf Cache(Of OrderLineRule).IsDefined Then
				mOrderLineRule = New OrderLineRule(Cache(Of OrderLineRule).GetID(mOrderLineRuleID))
			End If
		End If
	End Sub

	''' <summary>
	''' Varegruppe nummer
	''' </summary>
	<ALTALIO(PropertyType.NumericTextBox, "", 100, "Varegr.2 nr")>
	Public Property ArticleGroup2No() As Integer
		Get
			Return mArticleGroup2No
		End Get
		Set(ByVal value As Integer)
			If mArticleGroup2No <> value Then
				' A new number first tries to load the existing group with that number, and a
				' successful Fetch replaces this object's whole state. Example: setting 5 when
				' group 5 exists loads group 5. If group 5 does not exist, the number is just
				' stored, unless DenyCreate is set.
				If value = 0 OrElse Not Fetch("ArticleGroup2No=" & value) Then
					' Zero never throws, so the number can always be cleared.
					If value <> 0 AndAlso DenyCreate Then
						Throw New WarningException(GetClassName() & " ikke funnet")
					End If
					ChangeProperty(mArticleGroup2No, value)
					OnPropertyChange("ArticleGroup2No")
				End If
			End If
		End Set
	End Property
	''' <summary>
	''' Navnet
	''' </summary>
	<ALTALIO(PropertyType.SimpleTextBox, "", 100, "Varegr.2 navn")> Public Property Name() As String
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

	<ALTALIO(PropertyType.SimpleTextBox, "", 100, "Regel ID")> Public Property OrderLineRuleID() As Integer
		Get
			' Both getter and setter go through the OrderLineRule object, creating it on first
			' use.
			Return OrderLineRule.ID
		End Get
		Set(ByVal value As Integer)
			OrderLineRule.ID = value
		End Set
	End Property
	Private mOrderLineRuleID As Integer
	Private mOrderLineRule As OrderLineRule
	<ALTALIO(PropertyType.DraneVex, "", 100, "OrdreLinje Regel")>
	Public ReadOnly Property OrderLineRule() As OrderLineRule
		Get
			If mOrderLineRule Is Nothing Then
				' The rule object comes from the cache rather than from a query of its own.
				mOrderLineRule = Cache(Of OrderLineRule).GetID(mOrderLineRuleID)
				AddHandler mOrderLineRule.IdChanged, AddressOf LinkedPropertyIDChanged
			End If
			Return mOrderLineRule
		End Get
	End Property

	Protected Overrides Sub DeleteMe()
		Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
		SqlCmd.Parameters.AddWithValue("ArticleGroup2ID", mID)
		SqlCmd.CommandText = "Delete from ArticleGroup2s where ArticleGroup2ID=@ArticleGroup2ID"

		If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
		Try
			SqlCmd.ExecuteNonQuery()
		Catch ex As SqlClient.SqlException
			' Error 547 is a constraint conflict, such as a row still referencing this group. It
			' becomes a warning naming the group and the table reported in the error text.
			If ex.Number = 547 Then
				Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
			Else
				Throw
			End If
		Finally
			' The connection is closed whether the delete succeeds, is translated into a warning
			' or fails.
			SqlCon.Close()
		End Try
	End Sub

	Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
			SqlCmd.CommandText = "Select ArticleGroup2ID, Name, OrderLineRuleID, ArticleGroup2No from ArticleGroup2s"
			If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
		End If

		If SqlReader.Read Then
			Dim ChangedID As Boolean
			' IdChanged is raised only when the loaded row has a different ID than the object had,
			' so reloading the same row does not notify ID listeners.
			If mID <> SqlReader.GetInt32(0) Then
				mID = SqlReader.GetInt32(0)
				ChangedID = True
			End If

			mName = ISNull(SqlReader.Item(1), String.Empty)
			mOrderLineRuleID = ISNull(SqlReader.Item(2), 0)
			mArticleGroup2No = ISNull(SqlReader.Item(3), 0)

			If CloseReader Then SqlReader.Close()

			' An existing rule object is repointed so its IdChanged handler stays attached.
			If Not mOrderLineRule Is Nothing Then mOrderLineRule.ID = mOrderLineRuleID

			SetObjectState(IObjectBase.ObjectStateEnum.Normal)
			SetIsChanged(False)
			ValidateMe()
			If ChangedID Then OnIdChanged()
			OnPropertyChange(String.Empty)
			Return True
		Else
			SqlReader.Close()
			Return False
		End If
	End Function

	Protected Overrides Sub SaveMe()
		If IsValid Then
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
			' Fyller opp parameterene
			SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
			SqlCmd.Parameters.AddWithValue("OrderLineRuleID", IsNullIDDB(mOrderLineRule, mOrderLineRuleID))
			SqlCmd.Parameters.AddWithValue("ArticleGroup2No", mArticleGroup2No)

			If mID = 0 Then
				' Opprette en ny ArticleGroup2...
				SqlCmd.CommandText = "Insert into ArticleGroup2s (Name, OrderLineRuleID, ArticleGroup2No) " & _
				 "output inserted.ArticleGroup2ID Values (@Name, @OrderLineRuleID, @ArticleGroup2No)"
				' The OUTPUT clause returns the new identity, which becomes this object's ID.
				ChangeProperty(mID, System.Convert.ToInt32(SqlCmd.ExecuteScalar))
				OnPropertyChange("ID")
				OnIdChanged()
			Else
				' Iverksette en endring...
				SqlCmd.Parameters.AddWithValue("ArticleGroup2ID", mID)

				' The update matches on the ID alone, with no row-version condition as in
				' Component.
				SqlCmd.CommandText = "Update ArticleGroup2s set Name=@Name, OrderLineRuleID=@OrderLineRuleID, " & _
				 "ArticleGroup2No=@ArticleGroup2No where ArticleGroup2ID=@ArticleGroup2ID"
				SqlCmd.ExecuteNonQuery()
			End If
			SqlCon.Close()
		Else
			Throw New WarningException("Varegruppen er ikke gyldig" & vbNewLine & mError)
		End If

		Try
			' Handler exceptions are swallowed, so a failing listener cannot make a completed save
			' appear to fail.
			RaiseEvent SharedSaved(Me, New SavedEventArgs)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Setter status for IsValid og Error
	''' </summary>
	Private mError As String
	Protected Sub ValidateMe()
		mError = String.Empty

		' mName is not Nothing after Init or Clear, both of which set it to an empty string.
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
		mSqlId = GetType(ArticleGroup2).Name & "ID"
		mName = String.Empty
		ValidateMe()
	End Sub

	Protected Overrides Sub ClearMe()
		mName = String.Empty
		mOrderLineRuleID = 0
		mArticleGroup2No = 0
		If Not mOrderLineRule Is Nothing Then mOrderLineRule.Clear()
		ValidateMe()
	End Sub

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

	Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
		' Ordering is by name using String.CompareTo, which is culture-sensitive. obj must be an
		' ArticleGroup2, or the cast throws.
		Return mName.CompareTo(CType(obj, ArticleGroup2).mName)
	End Function

	Public Overrides Function ToString() As String
		' Controls that display items through ToString show the group name.
		Return mName
	End Function


	Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
		' A new rule ID marks the group as changed and modified, so it differs from the stored
		' row.
		SetIsChanged(True)
		SetObjectState(IObjectBase.ObjectStateEnum.Modified)
	End Sub

End Class
