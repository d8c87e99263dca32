' Holds one line of an article addition, stored in the ArticleAdditionLines table, with a price, a
' price type, a count, a factor flag and a link to at least one of an article or an article group.
' FetchMe loads a row, SaveMe inserts or updates it, and DeleteMe removes it. ValidateMe keeps
' IsValid and the Error text in step after loads, clears and link changes. The linked Article and
' ArticleGroup2 are fetched lazily from the cache by id, and their IdChanged events lead back into
' LinkedIdChanged. Child lines are loaded for a parent through fill, and the parent id is written
' back on save.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Article.ArticleNo,Article.Name,ArticleGroup2,Price,PriceType,Count,ApplyFactor")>
Public Class ArticleAdditionLine
  Inherits PELLANOR.ObjectBase
  Implements IDataErrorInfo
  Implements PELLANOR.IChild

#Region " Declarations "

  ''' <summary>
  ''' Parent addition and its stored id. SaveMe passes both to IsNullIDDB to fill the
  ''' ArticleAdditionId column, while FetchMe only sets the id.
  ''' </summary>
  Private mParent As PELLANOR.ObjectBase
  Private mParentId As Integer
  ''' <summary>
  ''' Until Article is read, only mArticleId is set, so ValidateMe and SaveMe pass both the object
  ''' and the id to the ObjectBase helpers.
  ''' </summary>
  Private mArticle As Article
  Private mArticleId As Integer
  Private mArticleGroup2 As ArticleGroup2
  Private mArticleGroup2Id As Integer
  Private mPrice As Decimal
  Private mPriceType As PriceTypeEnum
  Private mCount As Decimal
  Private mApplyFactor As Boolean
  ''' <summary>
  ''' Last validation message, empty when valid. ValidateMe compares against it so the Error
  ''' notification fires only when the text changes.
  ''' </summary>
  Private mError As String

#End Region   ' Declarations

#Region " Constructors "

  Public Sub New()
    Init()
  End Sub

  ''' <summary>
  ''' Stores the parent before Init runs, so the parent is already set during initialisation.
  ''' </summary>
  Public Sub New(Parent As PELLANOR.ObjectBase)
    mParent = Parent
    Init()
  End Sub

#End Region   ' Constructors

#Region " Properties "

  <ALTALIOAttribute(PropertyType.OneToOne, "", 100, "Vare")>
  Public ReadOnly Property Article As Article
    Get
      ' The first read loads the article from the cache by mArticleId and subscribes
      ' LinkedIdChanged. Later reads return the held object, so the handler is attached once per
      ' loaded article.
      If mArticle Is Nothing Then
        mArticle = PELLANOR.Cache(Of Article).GetID(mArticleId)
        AddHandler mArticle.IdChanged, AddressOf LinkedIdChanged
      End If
      Return mArticle
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.OneToOne, "", 100, "Varegruppe2")>
  Public ReadOnly Property ArticleGroup2 As ArticleGroup2
    Get
      ' Same lazy load and one-time subscription as Article, for the group link.
      If mArticleGroup2 Is Nothing Then
        mArticleGroup2 = PELLANOR.Cache(Of ArticleGroup2).GetID(mArticleGroup2Id)
        AddHandler mArticleGroup2.IdChanged, AddressOf LinkedIdChanged
      End If
      Return mArticleGroup2
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Text, "n", 70, "Pris")>
  Public Property Price As Decimal
    Get
      Return mPrice
    End Get
    Set(Value As Decimal)
      ' A change is announced only when ChangeProperty reports that the value actually changed.
      ' The other setters follow the same rule.
      If ChangeProperty(mPrice, Value) Then OnPropertyChange("Price")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Text, "", 140, "Pristype")>
  Public Property PriceType As PriceTypeEnum
    Get
      Return mPriceType
    End Get
    Set(Value As PriceTypeEnum)
      If ChangeProperty(mPriceType, Value) Then OnPropertyChange("PriceType")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Text, "0.###", 55, "Antall")>
  Public Property Count As Decimal
    Get
      Return mCount
    End Get
    Set(Value As Decimal)
      If ChangeProperty(mCount, Value) Then OnPropertyChange("Count")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Text, "", 75, "Bruk faktor")>
  Public Property ApplyFactor As Boolean
    Get
      Return mApplyFactor
    End Get
    Set(Value As Boolean)
      If ChangeProperty(mApplyFactor, Value) Then OnPropertyChange("ApplyFactor")
    End Set
  End Property

#End Region

#Region " Methods "

  ''' <summary>
  ''' Runs when a linked article or group gets a new id. It revalidates, marks the line changed,
  ''' sets its state to New, then raises a change with an empty property name.
  ''' </summary>
  Protected Sub LinkedIdChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
    ValidateMe()
    SetIsChanged(True)
    SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.New)
    OnPropertyChange(String.Empty)
  End Sub

  ''' <summary>
  ''' Resets every field to its type default (0 ids and amounts, False, NotUsed for PriceType) and
  ''' clears any linked objects already loaded, then recomputes the error for the emptied state.
  ''' </summary>
  Protected Overrides Sub ClearMe()
    mParent = Nothing
    mParentId = Nothing
    If Not mArticle Is Nothing Then mArticle.Clear()
    mArticleId = Nothing
    If Not mArticleGroup2 Is Nothing Then mArticleGroup2.Clear()
    mArticleGroup2Id = Nothing
    mPrice = Nothing
    mPriceType = Nothing
    mCount = Nothing
    mApplyFactor = Nothing
    ValidateMe()
  End Sub

  Protected Overrides Sub DeleteMe()
    Try
      Using _sqlManager = New PELLANOR.SqlManager(False)
        Using _command = _sqlManager.CreateCommand("delete from ArticleAdditionLines where ArticleAdditionLineId=@ArticleAdditionLineId")
          _command.Parameters.AddWithValue("ArticleAdditionLineId", mID)
          _command.ExecuteNonQuery()
        End Using
      End Using
    Catch ex As SqlClient.SqlException
      ' A SqlException numbered 547 becomes a WarningException with a localized message naming the
      ' line id and the table taken from the error text. Any other SqlException is rethrown
      ' unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    End Try
  End Sub

  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
    ' Without a supplied reader, a query with an optional where filter is run.
    ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader.
    If SqlReader Is Nothing Then
      Dim _sqlCommand As SqlClient.SqlCommand = SqlCon.CreateCommand
      _sqlCommand.CommandText = "Select ArticleAdditionLineId, ArticleAdditionId, ArticleId, ArticleGroup2Id, Price, PriceType, Count, ApplyFactor from ArticleAdditionLines"
      If filter <> "" Then _sqlCommand.CommandText &= " where " & filter
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = _sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      ' Columns are read by ordinal, so this order must match the select list above. NULL columns
      ' become the field's default, for example 0 for ids or NotUsed for PriceType.
      mID = SqlReader(0)
      mParentId = If(SqlReader.IsDBNull(1), Nothing, SqlReader.GetInt32(1))
      mArticleId = If(SqlReader.IsDBNull(2), Nothing, SqlReader.GetInt32(2))
      mArticleGroup2Id = If(SqlReader.IsDBNull(3), Nothing, SqlReader.GetInt32(3))
      mPrice = If(SqlReader.IsDBNull(4), Nothing, SqlReader.GetDecimal(4))
      mPriceType = If(SqlReader.IsDBNull(5), Nothing, CType(SqlReader.GetInt32(5), PriceTypeEnum))
      mCount = If(SqlReader.IsDBNull(6), Nothing, SqlReader.GetDecimal(6))
      mApplyFactor = If(SqlReader.IsDBNull(7), Nothing, SqlReader.GetBoolean(7))
      ' When closeReader is False the reader stays open so the caller can keep reading rows from
      ' it. A failed Read below closes it in every case.
      If closeReader Then
        SqlReader.Close()
      End If
      ' Linked objects that are already loaded are given the fetched ids rather than replaced.
      If Not mArticle Is Nothing Then
        mArticle.ID = mArticleId
      End If
      If Not mArticleGroup2 Is Nothing Then
        mArticleGroup2.ID = mArticleGroup2Id
      End If
      ' A fetched row is marked unchanged and revalidated before listeners hear about the new id
      ' and all properties.
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.UnChanged)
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
    ' Names the id column for the base class before the first validation.
    mSqlId = "ArticleAdditionLineId"
    ValidateMe()
  End Sub

  Protected Overrides Sub SaveMe()
    ' Invalid lines are never written; the caller gets a WarningException carrying mError.
    If IsValid Then
      Dim _sqlCommand As SqlClient.SqlCommand = SqlCon.CreateCommand
      _sqlCommand.Parameters.AddWithValue("ArticleAdditionId", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentId))
      _sqlCommand.Parameters.AddWithValue("ArticleId", PELLANOR.ObjectBase.IsNullIDDB(mArticle, mArticleId))
      _sqlCommand.Parameters.AddWithValue("ArticleGroup2Id", PELLANOR.ObjectBase.IsNullIDDB(mArticleGroup2, mArticleGroup2Id))
      _sqlCommand.Parameters.AddWithValue("Price", mPrice)
      _sqlCommand.Parameters.AddWithValue("PriceType", mPriceType)
      _sqlCommand.Parameters.AddWithValue("Count", mCount)
      _sqlCommand.Parameters.AddWithValue("ApplyFactor", mApplyFactor)
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      ' mID 0 means the line was never saved. The insert returns the new identity through its
      ' output clause, which is stored in mID and announced through OnIdChanged. Otherwise the row
      ' with mID is updated.
      If mID = 0 Then
        _sqlCommand.CommandText = "Insert into ArticleAdditionLines (ArticleAdditionId, ArticleId, ArticleGroup2Id, Price, PriceType, Count, ApplyFactor) output inserted.ArticleAdditionLineId values (@ArticleAdditionId, @ArticleId, @ArticleGroup2Id, @Price, @PriceType, @Count, @ApplyFactor)"
        ChangeProperty(mID, Convert.ToInt32(_sqlCommand.ExecuteScalar))
        OnIdChanged()
      Else
        _sqlCommand.Parameters.AddWithValue("ArticleAdditionLineId", mID)
        _sqlCommand.CommandText = "Update ArticleAdditionLines set ArticleAdditionId=@ArticleAdditionId, ArticleId=@ArticleId, ArticleGroup2Id=@ArticleGroup2Id, Price=@Price, PriceType=@PriceType, Count=@Count, ApplyFactor=@ApplyFactor where ArticleAdditionLineId=@ArticleAdditionLineId"
        _sqlCommand.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Varetilleggslinjen er ikke gyldig: " & mError)
    End If
  End Sub

  Protected Sub ValidateMe()
    Dim _error = String.Empty
    ' The only rule is that the line needs an article or an article group. When both resolve to id
    ' 0, the line is invalid.
    If PELLANOR.ObjectBase.ISNullID(mArticle, mArticleId) = 0 AndAlso
      PELLANOR.ObjectBase.ISNullID(mArticleGroup2, mArticleGroup2Id) = 0 Then _error = "Du må angi enten vare eller varegruppe."
    If _error = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
    If _error <> mError Then
      mError = _error
      OnPropertyChange("Error")
    End If
  End Sub

  ''' <summary>
  ''' Per-column errors are not reported: every column gets an empty string, and only Error carries
  ''' the message.
  ''' </summary>
  Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum PriceTypeEnum
    NotUsed
    Normal
    AddToMainArticlePrice
    SetAsMainArticlePrice
  End Enum

  ''' <summary>
  ''' Loads the line for the given parent by delegating to the filter-based Fill overload, with
  ''' ArticleAdditionId equal to the parent's id.
  ''' </summary>
  Public Overloads Function fill(ByRef Sqlreader As SqlClient.SqlDataReader, parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
    Return Fill(Sqlreader, "ArticleAdditionId=" & parent.ID)
  End Function

#End Region    ' Methods

End Class
