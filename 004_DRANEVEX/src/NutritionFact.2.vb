' Represents an article's nutrition declaration, stored as one row of NutritionFacts with
' macronutrient amounts, text fields and shelf-life data. Single loads go through FetchMe on the
' shared SqlCon, and GetList builds many objects on a connection of its own. Both paths fill
' fields through FillFromReader, which depends on BaseSQL's column order. Each setter for a
' numeric field calls ValidateMe, which keeps one message per broken rule in mRules. CheckRules
' then merges these messages into mError and sets validity, and the IDataErrorInfo members expose
' them so SaveMe can refuse invalid data.
Option Explicit On
Option Infer On
Option Strict On

Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Article.ArticleNo,Article.Name,Energy,Carbs,Fat,Protein", "Article.Name", "Næringsdeklarasjon", "Næringsdeklarasjoner")>
Public Class NutritionFact
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "   Variables"
    Private mArticleId As Integer
    ''' <summary>
    ''' Loaded lazily from mArticleId by the Article property when it is not set.
    ''' </summary>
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

    ''' <summary>
    ''' Maps a property name (or "Article.ArticleNo" for the article) to its current validation
    ''' message. A key is present only while its rule is broken.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    Private mError As String = String.Empty   ' Holder feilmeldingen i klassen

    ''' <summary>
    ''' The column order here fixes the ordinals FillFromReader reads, from 0 for the id to 13 for
    ''' ShelfLifeType, so both must change together.
    ''' </summary>
    Private Shared BaseSQL As String = "Select NutritionFactId, ArticleId, Energy, Carbs, Sugars, Proteins, " &
            "Fats, Saturates, Salt, Ingredients, StorageInstructions, UsageInstructions, ShelfLifeDays, " &
            "ShelfLifeType from NutritionFacts"

#End Region

#Region "Factory"
    Sub New()
        MyBase.New
        ' mSqlId is set before Init, as the other constructors also do.
        mSqlId = "NutritionFactId"
        Init()
        ValidateMe()
    End Sub

    Sub New(ByVal ID As Integer)
        MyBase.New
        mSqlId = "NutritionFactId"
        If ID <> 0 Then
            If FetchMe(Nothing, "NutritionFactId=" & ID, True) Then Exit Sub
        End If
        Init()
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Looks up the declaration for an existing article. If none is found, it starts a new one for
    ''' that article. Either way the passed article and its ID are stored, and a Nothing article
    ''' leaves mArticleId at 0, which fails the article rule.
    ''' </summary>
    Sub New(ByVal article As Article)
        MyBase.New
        mSqlId = "NutritionFactId"
        Dim fetched As Boolean = False
        If Not article Is Nothing AndAlso article.ID <> 0 Then
            fetched = FetchMe(Nothing, "Articleid=" & article.ID, True)
        End If
        If Not fetched Then Init()
        Me.mArticleId = If(article?.ID, 0)
        Me.mArticle = article
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Sets only the valid flag without running ValidateMe, so mRules starts empty for rows built
    ''' from a list.
    ''' </summary>
    Protected Sub New(ByVal FromSqlReader As SqlClient.SqlDataReader)
        ' Called from GetList. 
        MyBase.new
        mIsValid = True
        mSqlId = "NutritionFactId"
        FillFromReader(FromSqlReader)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' The setter ignores its value, so the ID changes only inside FetchMe and SaveMe, which write
    ''' mID.
    ''' </summary>
    Overrides Property ID As Integer
        Get
            Return MyBase.ID
        End Get
        Set(value As Integer)
            ' Empty
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Vare")>
    Public ReadOnly Property Article As Article
        Get
            ' Looks the article up in Cache(Of Article) by mArticleId and keeps the result for
            ' later calls.
            If mArticle Is Nothing Then mArticle = Cache(Of Article).GetID(mArticleId)
            Return mArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "0.0", 70, "Energi")>
    Public Property Energy As Decimal
        Get
            Return mEnergy
        End Get
        Set(value As Decimal)
            ' ValidateMe runs before the change event, so listeners that read Error or the item
            ' indexer see the updated rule state. The other numeric setters follow the same order.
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
        Set(value As Decimal)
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
        Set(value As Decimal)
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
        Set(value As Decimal)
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
        Set(value As Decimal)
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
        Set(value As Decimal)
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
        Set(value As Decimal)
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
        Set(value As String)
            ' Text fields have no rules, so their setters skip ValidateMe. ShelfLifeType's setter
            ' does the same.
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As Integer)
            If MyBase.ChangeProperty(mShelfLifeDays, value) Then
                ValidateMe()
                OnPropertyChange("ShelfLifeDays")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "0", 70, "Holdbarhetstype")>
    Public Property ShelfLifeType As ShelfLifeTypeEnum
        Get
            Return mShelfLifeType
        End Get
        Set(value As ShelfLifeTypeEnum)
            If MyBase.ChangeProperty(mShelfLifeType, value) Then
                OnPropertyChange("ShelfLifeType")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only the text fields need setting here, because the numeric fields already start at 0.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mStorageInstructions = String.Empty
        mIngredients = String.Empty
        mUsageInstructions = String.Empty
    End Sub

    Protected Overrides Sub ClearMe()
        ' Må lage egen ClearMe for å forhindre disposing av et delt objekt
        mEnergy = Nothing
        ' Assigning Nothing to a Decimal gives 0, so every amount is zeroed. The article link is
        ' left unchanged.
        mCarbs = Nothing
        mSugars = Nothing
        mProteins = Nothing
        mFats = Nothing
        mSaturates = Nothing
        mSalt = Nothing
        mIngredients = String.Empty
        mStorageInstructions = String.Empty
        mUsageInstructions = String.Empty
        mShelfLifeDays = 0
        mShelfLifeType = ShelfLifeTypeEnum.UseBy
    End Sub

    Protected Overrides Sub DeleteMe()
        Try
            ' The Commit call is reached only if the delete succeeds. An exception leaves
            ' SqlManager's Using block without committing.
            Using Sql As New SqlManager(True)
                Using cmd As SqlClient.SqlCommand = Sql.CreateCommand("delete from NutritionFacts where NutritionFactId=@NutritionFactId")
                    cmd.Parameters.AddWithValue("NutritionFactId", mID)
                    cmd.ExecuteNonQuery()
                End Using
                Sql.Commit()
            End Using
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' This error number becomes a WarningException naming the article number and the
                ' table taken from the server's message. Every other SQL error is rethrown
                ' unchanged.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mArticle.ArticleNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the fields by ordinal with typed getters, which throw on DBNull. Every selected column
    ''' must therefore hold a value.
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
        mShelfLifeType = CType(SqlReader.GetInt32(13), ShelfLifeTypeEnum)
    End Sub

    ''' <summary>
    ''' Opens its own connection from Database.CurrentDatabase, separate from SqlCon. A null or
    ''' empty filter returns every row, and each row becomes one object through the reader
    ''' constructor.
    ''' </summary>
    Overloads Shared Function GetList(ByVal Filter As String) As List(Of NutritionFact)
        Dim MyList As New List(Of NutritionFact)
        Using Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim Cmd As New SqlClient.SqlCommand(BaseSQL, Con)
            If Not String.IsNullOrEmpty(Filter) Then Cmd.CommandText &= " where " & Filter
            Dim Reader As SqlClient.SqlDataReader
            Con.Open()
            Reader = Cmd.ExecuteReader
            Do While Reader.Read
                MyList.Add(New NutritionFact(Reader))
            Loop
            Reader.Close()
            Con.Close()
        End Using
        Return MyList
    End Function


    ''' <summary>
    ''' Follows the same reader contract as in the other fetches: it creates its own reader when
    ''' none is passed, or consumes the next row of the caller's reader.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
        'Hente data
        If SqlReader Is Nothing Then
            Dim sqlc As SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlc.CommandText = BaseSQL
            If filter <> "" Then sqlc.CommandText &= " where " & filter
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' The timeout is given in seconds.
            sqlc.CommandTimeout = 60
            SqlReader = sqlc.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Keeping the previous ID lets OnIdChanged fire only when this fetch moved the object
            ' to a different record. For example, reloading record 12 over itself raises no ID
            ' change.
            Dim oldId As Integer = mID
            FillFromReader(SqlReader)
            If closeReader Then SqlReader.Close()

            ' Change notifications stay off while the state is rebuilt, then one blanket
            ' OnPropertyChange follows once they are back on.
            SetRaisePropertyChanged(False)
            ' A linked article object that is already held is repointed to the loaded ArticleId
            ' rather than replaced.
            If Not mArticle Is Nothing Then mArticle.ID = mArticleId
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            ValidateMe()
            If oldId <> mID Then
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

    Protected Overrides Sub SaveMe()
        ' mRules is not added to the exception here; the messages are available through Error.
        If Not IsValid Then Throw New WarningException("Næringsdeklarasjonen er ikke gyldig")
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        Cmd.Parameters.Add("ArticleId", SqlDbType.Int).Value = ObjectBase.IsNullIDDB(mArticle, mArticleId)
        Cmd.Parameters.Add("Energy", SqlDbType.Decimal).Value = mEnergy
        Cmd.Parameters.Add("Carbs", SqlDbType.Decimal).Value = mCarbs
        Cmd.Parameters.Add("Sugars", SqlDbType.Decimal).Value = mSugars
        Cmd.Parameters.Add("Proteins", SqlDbType.Decimal).Value = mProteins
        Cmd.Parameters.Add("Fats", SqlDbType.Decimal).Value = mFats
        Cmd.Parameters.Add("Saturates", SqlDbType.Decimal).Value = mSaturates
        Cmd.Parameters.Add("Salt", SqlDbType.Decimal).Value = mSalt
        Cmd.Parameters.Add("Ingredients", SqlDbType.NVarChar).Value = mIngredients
        Cmd.Parameters.Add("StorageInstructions", SqlDbType.NVarChar).Value = mStorageInstructions
        Cmd.Parameters.Add("UsageInstructions", SqlDbType.NVarChar).Value = mUsageInstructions
        Cmd.Parameters.Add("ShelfLifeDays", SqlDbType.Int).Value = mShelfLifeDays
        Cmd.Parameters.Add("ShelfLifeType", SqlDbType.Int).Value = mShelfLifeType

        If mID = 0 Then
            Cmd.CommandText = "Insert into NutritionFacts (ArticleId, Energy, Carbs, Sugars, Proteins, Fats, Saturates, " &
                "Salt, Ingredients, StorageInstructions, UsageInstructions, ShelfLifeDays, ShelfLifeType) " &
                "output inserted.NutritionFactId values (@ArticleId, @Energy, @Carbs, @Sugars, @Proteins, @Fats, @Saturates, " &
                "@Salt, @Ingredients, @StorageInstructions, @UsageInstructions, @ShelfLifeDays, @ShelfLifeType)"
            ' The new key comes back through OUTPUT inserted.NutritionFactId. mID is written
            ' directly because the ID setter ignores its value.
            mID = CInt(Cmd.ExecuteScalar())
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Cmd.Parameters.AddWithValue("NutritionFactId", mID)
            Cmd.CommandText = "Update NutritionFacts set ArticleId=@ArticleId, Energy=@Energy, Carbs=@Carbs, Sugars=@Sugars, " &
                "Proteins=@Proteins, Fats=@Fats, Saturates=@Saturates, Salt=@Salt, Ingredients=@Ingredients, " &
                "StorageInstructions=@StorageInstructions, UsageInstructions=@UsageInstructions, ShelfLifeDays=@ShelfLifeDays, " &
                "ShelfLifeType=@ShelfLifeType where NutritionFactId=@NutritionFactId"
            Cmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

    ''' <summary>
    ''' Merges all current rule messages into one CRLF-separated string. Error is raised only when
    ''' that text actually changed, and validity is set on every call.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim MyErrors(mRules.Count - 1) As String
            mRules.Values.CopyTo(MyErrors, 0)
            Dim NewError = Join(MyErrors, vbCrLf)
            If mError <> NewError Then
                mError = NewError
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

    ''' <summary>
    ''' Each rule either sets its key or removes it, so fixing a value clears its message. For
    ''' example, Energy -1 adds "Energy" and makes the object invalid, and setting it back to 0
    ''' removes the key.
    ''' </summary>
    Private Sub ValidateMe()
        ' Validering av eiendommer
        '----- ArticleId
        If mArticle Is Nothing AndAlso mArticleId = 0 Then
            mRules("Article.ArticleNo") = "Næringsdeklarasjonen må høre til en vare."
        Else
            mRules.Remove("Article.ArticleNo")
        End If

        '----- Energy
        If mEnergy < 0 Then
            mRules("Energy") = "Energi kan ikke være mindre enn 0"
        Else
            mRules.Remove("Energy")
        End If

        '----- Carbs
        If mCarbs < 0 Then
            mRules("Carbs") = "Karbohydrater kan ikke være mindre enn 0"
        Else
            mRules.Remove("Carbs")
        End If

        '----- Sugars
        If mSugars < 0 Then
            mRules("Sugars") = "Sukkerarter kan ikke være mindre enn 0"
        Else
            mRules.Remove("Sugars")
        End If

        '----- Proteins
        If mProteins < 0 Then
            mRules("Proteins") = "Proteiner kan ikke være mindre enn 0"
        Else
            mRules.Remove("Proteins")
        End If

        '----- Fats
        If mFats < 0 Then
            mRules("Fats") = "Fett kan ikke være mindre enn 0"
        Else
            mRules.Remove("Fats")
        End If

        '----- Saturates
        If mSaturates < 0 Then
            mRules("Saturates") = "Mettede fettsyrer kan ikke være mindre enn 0"
        Else
            mRules.Remove("Saturates")
        End If

        '----- Salt
        If mSalt < 0 Then
            mRules("Salt") = "Salt kan ikke være mindre enn 0"
        Else
            mRules.Remove("Salt")
        End If

        '----- ShelfLifeDays
        If mShelfLifeDays < 0 Then
            mRules("ShelfLifeDays") = "Holdbarhet kan ikke være mindre enn 0"
        Else
            mRules.Remove("ShelfLifeDays")
        End If

        Me.CheckRules()

    End Sub

#Region " IDataErrorInfo "

    ''' <summary>
    ''' Returns the message for a key in mRules, or an empty string when that rule holds or the name
    ''' has no rule.
    ''' </summary>
    Default ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

#End Region

End Class
