' Represents one component, meaning a row that links a main article to a contained article with a
' quantity, kept in the Components table. Constructors either fetch a row by ID or start empty,
' optionally bound to a parent article, and the Article and Parent objects are created lazily from
' the stored IDs. ValidateMe runs after each load, clear and article change and sets IsValid and
' Error. SaveMe refuses to write unless IsValid is true. Updates carry the RowVersion read by
' FetchMe, so a row changed by someone else since loading is not overwritten.
Imports System.ComponentModel
Imports PELLANOR


<ALTALIOClass("Article.ArticleNo,Article.Name,Count,CalculatedCost,Article.NetPrice", "ID", "Komponent", "Komponenter")>
Public Class Component
	Inherits ObjectBase
	Implements IDataErrorInfo, IChild

	''' <summary>
	''' The parent object is given to the constructor or created lazily. Until then mParentID holds
	''' the stored key.
	''' </summary>
	Private mParent As Article
	Private mParentID As Integer

	Private mArticle As Article
	Private mArticleID As Integer

	Private mCount As Decimal

	Sub New()
		Init()
	End Sub


	''' <summary>
	''' Laster inn den komponenten som matcher filteret
	''' </summary>
	''' <param name="ID">ID på klassen du vil laste inn</param>
	''' <remarks></remarks>
	Sub New(ByVal ID As Integer)
		' An ID of 0, or an ID with no matching row, leaves an empty initialised component instead
		' of failing.
		If ID = 0 OrElse Not Fetch("ComponentID=" & ID) Then Init()
	End Sub

	''' <summary>
	''' Oppretter en ny komponent for en gitt hovedartikkel
	''' </summary>
	''' <param name="Parent">hovedartikkelen</param>
	''' <remarks></remarks>
	Sub New(ByVal Parent As Article)
		MyBase.New()
		' The parent is assigned before Init, so the object is initialised with its main article
		' already known.
		mParent = Parent
		Init()
	End Sub

	''' <summary>
	''' Artikkelen
	''' </summary>
	<ALTALIO(PropertyType.DraneVex, "", 100, "Vare")> _
	Public ReadOnly Property Article() As Article
		Get
			If mArticle Is Nothing Then
				mArticle = New Article(mArticleID)
				' The linked article may only be looked up, not created. Its property changes feed
				' ArticleChanged, which revalidates and marks this component modified.
				mArticle.SetDenyCreate(True)
				AddHandler mArticle.PropertyChanged, AddressOf ArticleChanged
			End If
			Return mArticle
		End Get
	End Property

	''' <summary>
	''' Antallet
	''' </summary>
	<ALTALIO(PropertyType.SimpleTextBox, "0.######", 100, "Antall")> _
	Public Property Count() As Decimal
		Get
			Return mCount
		End Get
		Set(ByVal Value As Decimal)
			If ChangeProperty(mCount, Value) Then OnPropertyChange("Count")
		End Set
	End Property


	''' <summary>
	''' Hovedartikkelen
	''' </summary>
	<ALTALIO(PropertyType.DraneVex, "", 100, "Hovedvare")> _
	Public ReadOnly Property Parent() As Article
		Get
			If mParent Is Nothing Then
				' Unlike Article, no change handler is attached here, so edits to the parent
				' object do not mark the component changed.
				mParent = New Article(mParentID)
			End If
			Return mParent
		End Get
	End Property

	Protected Overrides Sub DeleteMe()
		Try
			Using Sql As New SqlManager(False)
				Using SqlCmd As SqlClient.SqlCommand = Sql.CreateCommand("delete from Components where ComponentID=@ComponentID")

					SqlCmd.Parameters.AddWithValue("ComponentID", mID)
					SqlCmd.ExecuteNonQuery()
				End Using
			End Using
		Catch ex As SqlClient.SqlException
			' SQL Server error 547 is a constraint conflict, typically another row still
			' referencing this one. It is turned into a user warning naming the article number and
			' the table reported in the error text.
			If ex.Number = 547 Then
				Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Article.ArticleNo, Database.GetTableNameFromError(ex.Message)))
			Else
				Throw
			End If
		End Try
	End Sub

	Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
			SqlCmd.CommandText = "Select ComponentID, MainArticleID, ArticleID, [Count], RowVersion from Components"
			' The filter is appended as raw SQL, so callers pass a complete condition such as
			' ComponentID=12.
			If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			' CloseConnection ties SqlCon to the reader, so closing the reader also closes the
			' connection.
			SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
		End If

		' Only one row is consumed per call. When fill passes in a shared reader, the caller reads
		' further components by calling again.
		If SqlReader.Read Then
			mID = SqlReader.Item(0)
			mParentID = ISNull(SqlReader.Item(1), String.Empty)
			mArticleID = ISNull(SqlReader.Item(2), 0)
			mCount = ISNull(SqlReader.Item(3), 0)

			' The row version is kept for the concurrency condition in SaveMe's update.
			mRowVersion = SqlReader.Item(4)

			' When CloseReader is False the reader stays open for the caller to continue reading.
			If CloseReader Then SqlReader.Close()

			' An already created Article object is repointed rather than replaced, so its
			' PropertyChanged handler stays attached.
			If Not mArticle Is Nothing Then mArticle.ID = mArticleID
			If Not mParent Is Nothing Then
				If mParent.ID <> mParentID Then
					mParentID = mParent.ID
					SetIsChanged(True)
					SetObjectState(IObjectBase.ObjectStateEnum.Modified)
				End If
			End If
			SetIsChanged(False)
			SetObjectState(IObjectBase.ObjectStateEnum.Normal)
			ValidateMe()
			OnIdChanged()
			' An empty name reports a change to every property, since all fields were reloaded.
			OnPropertyChange(String.Empty)
			Return True
		Else
			SqlReader.Close()
			Return False
		End If
	End Function

	Protected Overrides Sub SaveMe()
		If IsValid Then

			' A component must belong to a main article. The parent object's ID is used if it
			' exists, otherwise the stored ID.
			If ISNullID(mParent, mParentID) = 0 Then
				Throw New WarningException("Komponenten er ikke knyttet til noe hovedartikkel!")
			End If

			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
			' Fyller opp parameterene
			SqlCmd.Parameters.AddWithValue("MainArticleID", ObjectBase.IsNullIDDB(mParent, mParentID))
			SqlCmd.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleID))
			SqlCmd.Parameters.AddWithValue("Count", mCount)

			If mID = 0 Then
				' Opprette en ny Komponent...
				SqlCmd.CommandText = "Insert into Components (MainArticleID, ArticleID, Count) output inserted.ComponentID, inserted.RowVersion Values (@MainArticleID, @ArticleID, @Count)"
				Using SqlReader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
					SqlReader.Read()
					ChangeProperty(mID, SqlReader.GetInt32(0))
					mRowVersion = SqlReader.GetValue(1)
				End Using
				OnIdChanged()
			Else
				' Iverksette en endring...
				SqlCmd.Parameters.AddWithValue("ComponentID", mID)
				SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
				' Matching on both ID and RowVersion makes the update hit no row if another user
				' saved it since loading. For example, both load version A, the first save yields
				' version B, and the second update matches nothing.
				SqlCmd.CommandText = "Update Components set MainArticleID=@MainArticleID, ArticleID=@ArticleID, [Count]=@Count output inserted.RowVersion where ComponentID=@ComponentID and RowVersion=@RowVersion"
				Dim obj As Object = SqlCmd.ExecuteScalar
				' ExecuteScalar returns Nothing when no row was updated, so the connection is
				' closed before the warning is thrown.
				If obj Is Nothing Then
					SqlCon.Close()
					Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, Me.GetClassName))
				End If
				mRowVersion = obj
			End If
			SqlCon.Close()
		Else
			Throw New WarningException("Komponenten er ikke gyldig" & vbNewLine & mError)
		End If
	End Sub

	Protected Overrides Sub InitMe()
		mSqlId = GetType(Component).Name & "ID"
		ValidateMe()
	End Sub

	Protected Overrides Sub ClearMe()
		mArticleID = 0
		mCount = 0

		If Not mArticle Is Nothing Then mArticle.Clear()
		ValidateMe()
	End Sub

	Private mError As string
	Protected Sub ValidateMe()
		mError = String.Empty

		' An existing Article object takes precedence over the stored ID, since the user may have
		' changed it.
		If mArticle Is Nothing Then
			If mArticleID = 0 Then
				mError = "Du må angi en artikkel"
			End If
		Else
			If mArticle.ID = 0 Then
				mError = "Du må angi en artikkel"
			End If
		End If

		' Example: a new component with neither parent nor article has both IDs at 0, so it gets
		' both the missing-article message and this one.
		If ISNullID(mParent, mParentID) = ISNullID(mArticle, mArticleID) Then
			mError &= vbNewLine & "En komponent kan ikke inneholde seg selv..."
		End If


		If mError = String.Empty Then
			SetIsValid(True)
		Else
			SetIsValid(False)
		End If
	End Sub

	Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
		Get
			Return mError
		End Get
	End Property

	Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
		Get
			' No per-column messages are given; all errors are reported through Error.
			Return String.Empty
		End Get
	End Property

	Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, Parent As PELLANOR.IObjectBase) As Boolean Implements IChild.fill
		' Because the reader is supplied here, FetchMe builds no query and this filter is not
		' applied. The reader must already return the Components columns in the order FetchMe
		' reads them.
		Return FetchMe(Reader, "MainArticleID=" & Parent.ID, False)
	End Function

	Private Sub ArticleChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		ValidateMe()

		SetIsChanged(True)
		SetObjectState(IObjectBase.ObjectStateEnum.Modified)
		OnPropertyChange(String.Empty)
	End Sub

End Class
