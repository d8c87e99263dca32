' Holds the nutrition declaration for one article as a row of NutritionFacts, loaded by ID, by
' article, or in bulk through GetList, which builds one object per reader row. Setters for the
' numeric values and shelf-life days call ValidateMe. ValidateMe rebuilds mRules, and CheckRules
' turns those rules into Error and IsValid, which IDataErrorInfo then exposes per property. SaveMe
' refuses an invalid object, then inserts when mID is 0 or updates otherwise. DeleteMe turns a
' foreign key conflict into a warning. The column order of BaseSQL must match the ordinals read in
' FillFromReader.
Imports PELLANOR

<ALTALIOClassAttribute("Article.ArticleNo,Article.Name,Energy,Carbs,Fat,Protein", "Article.Name", "Næringsdeklarasjon", "Næringsdeklarasjoner")>
Public Class NutritionFact
	Inherits PELLANOR.ObjectBase
	Implements ComponentModel.IDataErrorInfo
	''' <summary>
	''' The article is held two ways: mArticleId, as loaded from or saved to the row, and mArticle,
	''' either passed in or fetched on first read of Article; ValidateMe accepts either one.
	''' </summary>
	Private mArticleId As Integer
	Private mArticle As Article
	Private mEnergy As Decimal
	Private mCarbs As Decimal
	Private mSugars As Decimal
	Private mProteins As Decimal
	Private mFats As Decimal
	Private mSaturates As Decimal
	Private mSalt As Decimal
	Private mIngredients As String
	Private mStorageInstructions As String
	Private mUsageInstructions As String
	Private mShelfLifeDays As Integer
	Private mShelfLifeType As ShelfLifeTypeEnum
	Private mAllergens As AllergensEnum
	Private mDiet As DietEnum
	Private mSpiciness As Integer
	''' <summary>
	''' Holds the failing validation messages, keyed by property name (the article rule uses the key
	''' Article.ArticleNo); a key is present only while its rule fails, and both Item and CheckRules
	''' read from it.
	''' </summary>
	Private mRules As New Dictionary(Of String, String)
	''' <summary>
	''' Holds all current messages joined by newlines; CheckRules compares against it so that the
	''' Error change is raised only when the text actually differs.
	''' </summary>
	Private mError As String = String.Empty

	''' <summary>
	''' The column order here fixes the ordinals FillFromReader reads, from NutritionFactId at 0 to
	''' Spiciness at 16; FetchMe and GetList append a where clause to it.
	''' </summary>
	Private Shared BaseSQL As String = "Select NutritionFactId, ArticleId, Energy, Carbs, Sugars, Proteins, Fats, Saturates, Salt, Ingredients, StorageInstructions, UsageInstructions, ShelfLifeDays, ShelfLifeType, Allergens, Diet, Spiciness " &
	 "from NutritionFacts"
	Public Sub New()
		MyBase.New()
		MyBase.mSqlId = "NutritionFactId"
		Init()
		ValidateMe()
	End Sub

	''' <summary>
	''' An ID of 0, or one with no matching row, leaves a fresh unsaved object with cleared state
	''' and validation run; otherwise FetchMe loads and validates the row.
	''' </summary>
	Public Sub New(ByVal ID As Integer)
		MyBase.New()
		MyBase.mSqlId = "NutritionFactId"
		If ID = 0 OrElse Not FetchMe(Nothing, "NutritionFactId=" & ID, True) Then
			Init()
			ValidateMe()
		End If
	End Sub

	Public Sub New(ByVal article As Article)
		MyBase.New()
		MyBase.mSqlId = "NutritionFactId"
		' Nothing, an unsaved article (ID 0) or an article without a row all start a new record;
		' the inner If avoids reading ID on Nothing.
		If If(article Is Nothing, True, article.ID = 0) OrElse Not FetchMe(Nothing, "Articleid=" & article.ID, True) Then
			Init()
		End If
		' This is set after the fetch in every case, so a new record is already bound to the given
		' article, and the article rule in ValidateMe passes whenever article is not Nothing.
		mArticleId = If(article?.ID, 0)
		mArticle = article
		ValidateMe()
	End Sub

	''' <summary>
	''' GetList uses this for each row: it marks the object valid directly and skips ValidateMe, so
	''' mRules stays empty until a validated setter runs.
	''' </summary>
	Protected Sub New(ByVal FromSqlReader As SqlClient.SqlDataReader)
		MyBase.New()
		MyBase.mSqlId = "NutritionFactId"
		MyBase.mIsValid = True
		FillFromReader(FromSqlReader)
	End Sub

	''' <summary>
	''' The setter ignores assigned values; the ID changes only through FillFromReader or the insert
	''' in SaveMe.
	''' </summary>
	Public Overloads Overrides Property ID As Integer
		Get
			Return MyBase.ID
		End Get
		Set (value As Integer)

		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Energi")>
	Public Property Energy As Decimal
		Get
			Return mEnergy
		End Get
		Set (ByVal value As Decimal)
			' Each numeric setter validates and notifies only when ChangeProperty returns True;
			' setting Energy to 1000 adds the Energy rule, Error gains its message and IsValid
			' turns False.
			If MyBase.ChangeProperty(mEnergy, value) Then
				ValidateMe()
				OnPropertyChange("Energy")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Karbohydrater")>
	Public Property Carbs As Decimal
		Get
			Return mCarbs
		End Get
		Set (ByVal value As Decimal)
			If MyBase.ChangeProperty(mCarbs, value) Then
				ValidateMe()
				OnPropertyChange("Carbs")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Sukkerarter")>
	Public Property Sugars As Decimal
		Get
			Return mSugars
		End Get
		Set (ByVal value As Decimal)
			If MyBase.ChangeProperty(mSugars, value) Then
				ValidateMe()
				OnPropertyChange("Sugars")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Proteiner")>
	Public Property Proteins As Decimal
		Get
			Return mProteins
		End Get
		Set (ByVal value As Decimal)
			If MyBase.ChangeProperty(mProteins, value) Then
				ValidateMe()
				OnPropertyChange("Proteins")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Fett")>
	Public Property Fats As Decimal
		Get
			Return mFats
		End Get
		Set (ByVal value As Decimal)
			If MyBase.ChangeProperty(mFats, value) Then
				ValidateMe()
				OnPropertyChange("Fats")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Mettede fettsyrer")>
	Public Property Saturates As Decimal
		Get
			Return mSaturates
		End Get
		Set (ByVal value As Decimal)
			If MyBase.ChangeProperty(mSaturates, value) Then
				ValidateMe()
				OnPropertyChange("Saturates")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0.0", 70, "Salt")>
	Public Property Salt As Decimal
		Get
			Return mSalt
		End Get
		Set (ByVal value As Decimal)
			If MyBase.ChangeProperty(mSalt, value) Then
				ValidateMe()
				OnPropertyChange("Salt")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "", 100, "Ingredienser")>
	Public Property Ingredients As String
		Get
			Return mIngredients
		End Get
		Set (ByVal value As String)
			' The text, enum and Spiciness setters notify without calling ValidateMe, since
			' ValidateMe checks none of these values.
			If MyBase.ChangeProperty(mIngredients, value) Then
				OnPropertyChange("Ingredients")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "", 100, "Oppbevaring")>
	Public Property StorageInstructions As String
		Get
			Return mStorageInstructions
		End Get
		Set (ByVal value As String)
			If MyBase.ChangeProperty(mStorageInstructions, value) Then
				OnPropertyChange("StorageInstructions")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "", 100, "Bruksanvisning")>
	Public Property UsageInstructions As String
		Get
			Return mUsageInstructions
		End Get
		Set (ByVal value As String)
			If MyBase.ChangeProperty(mUsageInstructions, value) Then
				OnPropertyChange("UsageInstructions")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0", 70, "Holdbarhet")>
	Public Property ShelfLifeDays As Integer
		Get
			Return mShelfLifeDays
		End Get
		Set (ByVal value As Integer)
			If MyBase.ChangeProperty(mShelfLifeDays, value) Then
				ValidateMe()
				OnPropertyChange("ShelfLifeDays")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "", 70, "Holdbarhetstype")>
	Public Property ShelfLifeType As ShelfLifeTypeEnum
		Get
			Return mShelfLifeType
		End Get
		Set (ByVal value As ShelfLifeTypeEnum)
			If MyBase.ChangeProperty(mShelfLifeType, value) Then
				OnPropertyChange("ShelfLifeType")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "", 150, "Allergener")>
	Public Property Allergens As AllergensEnum
		Get
			Return mAllergens
		End Get
		Set (ByVal value As AllergensEnum)
			If MyBase.ChangeProperty(mAllergens, value) Then
				OnPropertyChange("Allergens")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "", 70, "Diett")>
	Public Property Diet As DietEnum
		Get
			Return mDiet
		End Get
		Set (ByVal value As DietEnum)
			If MyBase.ChangeProperty(mDiet, value) Then
				OnPropertyChange("Diet")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.String, "0", 70, "Styrkegrad")>
	Public Property Spiciness As Integer
		Get
			Return mSpiciness
		End Get
		Set (value As Integer)
			If MyBase.ChangeProperty(mSpiciness, value) Then
				OnPropertyChange("Spiciness")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Object, "", 100, "Vare")>
	Public ReadOnly Property Article As Article
		Get
			' The article is resolved lazily from mArticleId through Cache on first read and kept
			' in mArticle afterwards.
			If mArticle Is Nothing Then mArticle = Cache(Of Article).GetID(mArticleId)
			Return mArticle
		End Get
	End Property

	''' <summary>
	''' Gives the three text fields empty strings so that they are not Nothing before any value is
	''' set.
	''' </summary>
	Protected Overrides Sub InitMe()
		mStorageInstructions = String.Empty
		mIngredients = String.Empty
		mUsageInstructions = String.Empty
	End Sub

	''' <summary>
	''' Resets every stored value to its default: zero amounts, empty text, UseBy shelf-life type,
	''' Omnivore diet and no allergen flags (0); mID and mArticleId are left untouched.
	''' </summary>
	Protected Overrides Sub ClearMe()
		mEnergy = 0
		mCarbs = 0
		mSugars = 0
		mProteins = 0
		mFats = 0
		mSaturates = 0
		mSalt = 0
		mIngredients = String.Empty
		mStorageInstructions = String.Empty
		mUsageInstructions = String.Empty
		mShelfLifeDays = 0
		mShelfLifeType = ShelfLifeTypeEnum.UseBy
		mDiet = DietEnum.Omnivore
		mAllergens = 0
		mSpiciness = 0
	End Sub

	Protected Overrides Sub DeleteMe()
		Try
			' tm.Commit is reached only if ExecuteNonQuery completes without throwing.
			Using tm As New PELLANOR.SqlManager(True)
				Using SqlCmd As SqlClient.SqlCommand = tm.CreateCommand("delete from NutritionFacts where NutritionFactId=@NutritionFactId")
					SqlCmd.Parameters.AddWithValue("NutritionFactId", mID)
					SqlCmd.ExecuteNonQuery()
				End Using
				tm.Commit()
			End Using
		Catch ex As SqlClient.SqlException
			' 547 is SQL Server's constraint-conflict error: another table still references this
			' row, so it becomes a warning naming the article number and the table taken from the
			' error text; other SQL errors propagate unchanged.
			If ex.Number = 547 Then
				Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Article?.ArticleNo, PELLANOR.Database.GetTableNameFromError(ex.Message)))
			Else
				Throw
			End If
		End Try
	End Sub

	''' <summary>
	''' The ordinals follow BaseSQL, and values are read without null checks, so each column must be
	''' non-null; the integer columns for ShelfLifeType, Allergens and Diet are converted implicitly
	''' to their enum types.
	''' </summary>
	Protected Sub FillFromReader(ByVal SqlReader As SqlClient.SqlDataReader)
		mID = SqlReader.GetInt32(0)
		mArticleId = SqlReader.GetInt32(1)
		mEnergy = SqlReader.GetDecimal(2)
		mCarbs = SqlReader.GetDecimal(3)
		mSugars = SqlReader.GetDecimal(4)
		mProteins = SqlReader.GetDecimal(5)
		mFats = SqlReader.GetDecimal(6)
		mSaturates = SqlReader.GetDecimal(7)
		mSalt = SqlReader.GetDecimal(8)
		mIngredients = SqlReader.GetString(9)
		mStorageInstructions = SqlReader.GetString(10)
		mUsageInstructions = SqlReader.GetString(11)
		mShelfLifeDays = SqlReader.GetInt32(12)
		mShelfLifeType = SqlReader.GetInt32(13)
		mAllergens = SqlReader.GetInt32(14)
		mDiet = SqlReader.GetInt32(15)
		mSpiciness = SqlReader.GetInt32(16)
	End Sub

	''' <summary>
	''' Filter is appended verbatim as a where clause; for example, GetList("ArticleId=5") selects
	''' that article's rows, and an empty or Nothing filter returns every row.
	''' </summary>
	Public Shared Function GetList(ByVal Filter As String) As List(Of NutritionFact)
		Dim ret As New List(Of NutritionFact)
		Using oConn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
			Dim oCmd As New SqlClient.SqlCommand(NutritionFact.BaseSQL, oConn)
			If String.IsNullOrEmpty(Filter) = False Then
				oCmd.CommandText &= " where " & Filter
			End If
			oConn.Open()
			Dim SqlReader As SqlClient.SqlDataReader = oCmd.ExecuteReader()
			While SqlReader.Read
				ret.Add(New NutritionFact(SqlReader))
			End While
			SqlReader.Close()
			oConn.Close()
		End Using
		Return ret
	End Function

	''' <summary>
	''' Either runs BaseSQL with an optional filter on the shared SqlCon, or reads the next row from
	''' a reader the caller passes in; when no row is left it closes the reader and returns False.
	''' </summary>
	Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim oCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
			oCmd.CommandText = NutritionFact.BaseSQL
			If filter <> "" Then
				oCmd.CommandText &= " where " & filter
			End If
			If SqlCon.State = ConnectionState.Closed Then
				SqlCon.Open()
			End If
			oCmd.CommandTimeout = 60
			' CloseConnection ties SqlCon to the reader, so closing the reader below also closes
			' the connection.
			SqlReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
		End If
		If SqlReader.Read Then
			Dim oldid As Integer = mID
			FillFromReader(SqlReader)
			If closeReader Then
				SqlReader.Close()
			End If
			' Change events are suppressed while state is reset from the loaded row; a single
			' change with an empty property name is raised at the end instead of one per field.
			SetRaisePropertyChanged(False)
			If mArticle IsNot Nothing Then mArticle.ID = mArticleId
			SetIsChanged(False)
			SetObjectState(IObjectBase.ObjectStateEnum.Exists)
			ValidateMe()
			' OnIdChanged fires only when the loaded row's ID differs from the ID held before the
			' fetch; for example, it fires going from 0 to 12 on a first load, but not on a reload
			' of row 12.
			If oldid <> mID Then
				OnIdChanged()
			End If
			SetRaisePropertyChanged(True)
			OnPropertyChange(String.Empty)
			Return True
		Else
			SqlReader.Close()
			Return False
		End If
	End Function

	''' <summary>
	''' An invalid object is refused with a warning; both branches share the same parameters, and
	''' mID 0 selects the insert while any other value updates that row.
	''' </summary>
	Protected Overrides Sub SaveMe()
		If IsValid Then
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
			SqlCmd.Parameters.Add("ArticleId", SqlDbType.Int).Value = ObjectBase.IsNullIDDB(mArticle, mArticleId)
			SqlCmd.Parameters.Add("Energy", SqlDbType.Decimal).Value = mEnergy
			SqlCmd.Parameters.Add("Carbs", SqlDbType.Decimal).Value = mCarbs
			SqlCmd.Parameters.Add("Sugars", SqlDbType.Decimal).Value = mSugars
			SqlCmd.Parameters.Add("Proteins", SqlDbType.Decimal).Value = mProteins
			SqlCmd.Parameters.Add("Fats", SqlDbType.Decimal).Value = mFats
			SqlCmd.Parameters.Add("Saturates", SqlDbType.Decimal).Value = mSaturates
			SqlCmd.Parameters.Add("Salt", SqlDbType.Decimal).Value = mSalt
			SqlCmd.Parameters.Add("Ingredients", SqlDbType.NVarChar).Value = mIngredients
			SqlCmd.Parameters.Add("StorageInstructions", SqlDbType.NVarChar).Value = mStorageInstructions
			SqlCmd.Parameters.Add("UsageInstructions", SqlDbType.NVarChar).Value = mUsageInstructions
			SqlCmd.Parameters.Add("ShelfLifeDays", SqlDbType.Int).Value = mShelfLifeDays
			SqlCmd.Parameters.Add("ShelfLifeType", SqlDbType.Int).Value = mShelfLifeType
			SqlCmd.Parameters.Add("Allergens", SqlDbType.Int).Value = mAllergens
			SqlCmd.Parameters.Add("Diet", SqlDbType.Int).Value = mDiet
			SqlCmd.Parameters.Add("Spiciness", SqlDbType.Int).Value = mSpiciness
			If mID = 0 Then
				SqlCmd.CommandText = "Insert into NutritionFacts (ArticleId, Energy, Carbs, Sugars, Proteins, Fats, Saturates, Salt, Ingredients, StorageInstructions, UsageInstructions, ShelfLifeDays, ShelfLifeType, Allergens, Diet, Spiciness) " & _
				"output inserted.NutritionFactId values (@ArticleId, @Energy, @Carbs, @Sugars, @Proteins, @Fats, @Saturates, @Salt, @Ingredients, @StorageInstructions, @UsageInstructions, @ShelfLifeDays, @ShelfLifeType, @Allergens, @Diet, @Spiciness)"
				' The output clause returns the generated NutritionFactId as the scalar result,
				' which becomes mID before the ID and IdChanged notifications are raised.
				mID = CInt(SqlCmd.ExecuteScalar())
				OnPropertyChange("ID")
				OnIdChanged()
			Else
				SqlCmd.Parameters.AddWithValue("NutritionFactId", mID)
				SqlCmd.CommandText = "Update NutritionFacts set ArticleId=@ArticleId, Energy=@Energy, Carbs=@Carbs, Sugars=@Sugars, Proteins=@Proteins, Fats=@Fats, Saturates=@Saturates, Salt=@Salt, Ingredients=@Ingredients, StorageInstructions=@StorageInstructions, UsageInstructions=@UsageInstructions, ShelfLifeDays=@ShelfLifeDays, ShelfLifeType=@ShelfLifeType, Allergens=@Allergens, Diet=@Diet, Spiciness=@Spiciness where NutritionFactId=@NutritionFactId"
				SqlCmd.ExecuteNonQuery()
			End If
			SqlCon.Close()
		Else
			Throw New ComponentModel.WarningException("Næringsdeklarasjonen er ikke gyldig")
		End If
	End Sub

	''' <summary>
	''' Any entries in mRules are joined with newlines into Error (raised only when the text
	''' changed) and mark the object invalid; an empty mRules clears Error and marks it valid.
	''' </summary>
	Private Sub CheckRules()
		If mRules.Count > 0 Then
			Dim errors(mRules.Count - 1) As String
			mRules.Values.CopyTo(errors, 0)
			Dim strerrors As String = Join(errors, vbNewLine)
			If mError <> strerrors Then
				mError = strerrors
				OnPropertyChange("Error")
			End If
			SetIsValid(False)
			Exit Sub
		End If
		If mError <> String.Empty Then
			mError = String.Empty
			OnPropertyChange("Error")
		End If
		SetIsValid(True)
	End Sub

	''' <summary>
	''' Every validated rule is rechecked on each call, adding or removing that property's entry
	''' before handing off to CheckRules; for example, Fats of -1 with Salt of 1000 leaves two
	''' entries and a two-line Error.
	''' </summary>
	Private Sub ValidateMe()
		' The rule fails only when there is neither a held article nor an article ID; either one
		' alone is enough.
		If mArticle Is Nothing AndAlso mArticleId = 0 Then
			mRules("Article.ArticleNo") = "Næringsdeklarasjonen må høre til en vare."
		Else
			mRules.Remove("Article.ArticleNo")
		End If
		If mEnergy < 0 Then
			mRules("Energy") = "Energi kan ikke være mindre enn 0"
		ElseIf mEnergy > 999 Then
			mRules("Energy") = "Energi kan ikke være mer enn 999"
		Else
			mRules.Remove("Energy")
		End If
		If mCarbs < 0 Then
			mRules("Carbs") = "Karbohydrater kan ikke være mindre enn 0"
		ElseIf mCarbs > 999 Then
			mRules("Carbs") = "Karbohydrater kan ikke være mer enn 999"
		Else
			mRules.Remove("Carbs")
		End If
		If mSugars < 0 Then
			mRules("Sugars") = "Sukkerarter kan ikke være mindre enn 0"
		ElseIf mSugars > 999 Then
			mRules("Sugars") = "Sukkerarter kan ikke være mer enn 999"
		Else
			mRules.Remove("Sugars")
		End If
		If mProteins < 0 Then
			mRules("Proteins") = "Proteiner kan ikke være mindre enn 0"
		ElseIf mProteins > 999 Then
			mRules("Proteins") = "Proteiner kan ikke være mer enn 999"
		Else
			mRules.Remove("Proteins")
		End If
		If mFats < 0 Then
			mRules("Fats") = "Fett kan ikke være mindre enn 0"
		ElseIf mFats > 999 Then
			mRules("Fats") = "Fett kan ikke være mer enn 999"
		Else
			mRules.Remove("Fats")
		End If
		If mSaturates < 0 Then
			mRules("Saturates") = "Mettede fettsyrer kan ikke være mindre enn 0"
		ElseIf mSaturates > 999 Then
			mRules("Saturates") = "Mettede fettsyrer kan ikke være mer enn 999"
		Else
			mRules.Remove("Saturates")
		End If
		If mSalt < 0 Then
			mRules("Salt") = "Salt kan ikke være mindre enn 0"
		ElseIf mSalt > 999 Then
			mRules("Salt") = "Salt kan ikke være mer enn 999"
		Else
			mRules.Remove("Salt")
		End If
		If mShelfLifeDays < 0 Then
			mRules("ShelfLifeDays") = "Holdbarhet kan ikke være mindre enn 0"
		ElseIf mShelfLifeDays > Integer.MaxValue Then
			mRules("ShelfLifeDays") = "Holdbarhet kan ikke være mer enn maks integer"
		Else
			mRules.Remove("ShelfLifeDays")
		End If
		CheckRules()
	End Sub

	''' <summary>
	''' Returns the message for a property name, or an empty string when that rule passes; the
	''' article rule answers to Article.ArticleNo.
	''' </summary>
	Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
		Get
			If mRules.ContainsKey(columnName) Then
				Return mRules(columnName)
			Else
				Return String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property [Error] As String Implements ComponentModel.IDataErrorInfo.Error
		Get
			Return mError
		End Get
	End Property
End Class
