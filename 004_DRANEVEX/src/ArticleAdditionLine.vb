' Represents one line of an article add-on, stored in ArticleAdditionLines and pointing at an
' article or an article group, plus a price, price type, count and factor flag. The owning
' add-on's list reaches FetchMe through the IChild fill with an ArticleAdditionId filter, and
' SaveMe writes the row with the parent's key. The linked article and group are taken from
' PELLANOR.Cache on first read. Their IdChanged events revalidate the line and mark it changed. A line
' is valid only when at least one of the two links gives a non-zero id.
<PELLANOR.ALTALIOClass("Article.ArticleNo,Article.Name,ArticleGroup2,Price,PriceType,Count,ApplyFactor")>
Public Class ArticleAdditionLine
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, PELLANOR.IChild

    ''' <summary>
    ''' Kept untyped, unlike the add-on's parent; SaveMe passes it to IsNullIDDB for
    ''' ArticleAdditionId.
    ''' </summary>
    Private mParent As PELLANOR.ObjectBase
    Private mParentId As Integer
    ''' <summary>
    ''' Filled from the cache on first read of Article; until then mArticleId alone holds the link.
    ''' </summary>
    Private mArticle As Article
    Private mArticleId As Integer
    Private mArticleGroup2 As ArticleGroup2
    Private mArticleGroup2Id As Integer
    Private mPrice As Decimal
    Private mPriceType As PriceTypeEnum
    Private mCount As Decimal
    Private mApplyFactor As Boolean

    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Parent As PELLANOR.ObjectBase)
        mParent = Parent
        MyBase.Init()
    End Sub


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectBase, "", 100, "Vare")>
    Public ReadOnly Property Article() As Article
        Get
            If mArticle Is Nothing Then
                ' The handler is attached when the object is first fetched, so a later id change
                ' on it flows into LinkedIdChanged; ArticleGroup2 does the same.
                mArticle = PELLANOR.Cache(Of Article).GetID(mArticleId)
                AddHandler mArticle.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticle
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectBase, "", 100, "Varegruppe2")>
    Public ReadOnly Property ArticleGroup2() As ArticleGroup2
        Get
            If mArticleGroup2 Is Nothing Then
                mArticleGroup2 = PELLANOR.Cache(Of ArticleGroup2).GetID(mArticleGroup2Id)
                AddHandler mArticleGroup2.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mArticleGroup2
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "n", 70, "Pris")>
    Public Property Price() As Decimal
        Get
            Return mPrice
        End Get
        Set(ByVal value As Decimal)
            If MyBase.ChangeProperty(mPrice, value) Then
                MyBase.OnPropertyChange("Price")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 140, "Pristype")>
    Public Property PriceType As PriceTypeEnum
        Get
            Return mPriceType
        End Get
        Set(ByVal value As PriceTypeEnum)
            If MyBase.ChangeProperty(mPriceType, value) Then
                MyBase.OnPropertyChange("PriceType")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "0.###", 55, "Antall")>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            If MyBase.ChangeProperty(mCount, value) Then
                MyBase.OnPropertyChange("Count")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 75, "Bruk faktor")>
    Public Property ApplyFactor() As Boolean
        Get
            Return mApplyFactor
        End Get
        Set(ByVal value As Boolean)
            If MyBase.ChangeProperty(mApplyFactor, value) Then
                MyBase.OnPropertyChange("ApplyFactor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared by both links: any id change on the article or group re-checks the either-or rule,
    ''' flags the line as changed for saving and refreshes every bound property.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ValidateMe()
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.NewOrChanged)
        MyBase.OnPropertyChange(String.Empty)
    End Sub

    Protected Overrides Sub ClearMe()
        mParent = Nothing
        mParentId = 0
        ' Linked objects are cleared in place rather than dropped, so the handlers attached to
        ' them stay connected.
        If Not mArticle Is Nothing Then mArticle.Clear()
        mArticleId = 0
        If Not mArticleGroup2 Is Nothing Then mArticleGroup2.Clear()
        mArticleGroup2Id = 0
        ' Assigning Nothing to a Decimal gives 0, the same value FetchMe uses for a null price or
        ' count.
        mPrice = Nothing
        mPriceType = PriceTypeEnum.NotUsed
        mCount = Nothing
        mApplyFactor = False
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        Try
            ' Unlike the add-on's delete, this SqlManager is created with False, and no Commit is
            ' called.
            Using sqlsavecon As New PELLANOR.SqlManager(False)
                Using Sqlcom As SqlClient.SqlCommand = sqlsavecon.CreateCommand("delete from ArticleAdditionLines where ArticleAdditionLineId=@ArticleAdditionLineId")
                    Sqlcom.Parameters.AddWithValue("ArticleAdditionLineId", mID)
                    Sqlcom.ExecuteNonQuery()
                End Using
            End Using
        Catch SQLex As SqlClient.SqlException
            If SQLex.Number = 547 Then
                'Constraint violation.. Some table has a foreign key to this row.
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(SQLex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        Dim Sqlcom As SqlClient.SqlCommand

        ' With no reader passed in, this builds and runs its own query; a passed reader is used as
        ' is and advanced by one row.
        If SqlReader Is Nothing Then
            Sqlcom = Me.SqlCon.CreateCommand
            Sqlcom.CommandText = "Select ArticleAdditionLineId, ArticleAdditionId, ArticleId, ArticleGroup2Id, Price, PriceType, Count, ApplyFactor from ArticleAdditionLines"
            If filter <> "" Then
                ' No ordering is added here, so lines come back in whatever order the database
                ' returns them.
                Sqlcom.CommandText &= " where " & filter
            End If

            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            SqlReader = Sqlcom.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        With SqlReader
            If .Read Then
                MyBase.mID = .Item(0)
                mParentId = If(.IsDBNull(1), 0, .GetInt32(1))
                mArticleId = If(.IsDBNull(2), 0, .GetInt32(2))
                mArticleGroup2Id = If(.IsDBNull(3), 0, .GetInt32(3))
                ' Null price and count read as 0, a null price type as NotUsed, and a null factor
                ' flag as False.
                mPrice = If(.IsDBNull(4), 0, .GetDecimal(4))
                mPriceType = If(.IsDBNull(5), PriceTypeEnum.NotUsed, .GetInt32(5))
                mCount = If(.IsDBNull(6), 0, .GetDecimal(6))
                mApplyFactor = If(.IsDBNull(7), False, .GetBoolean(7))

                If closeReader Then
                    .Close()
                End If

                ' Linked objects that already exist get the new id assigned instead of being
                ' replaced, so their handlers stay attached. The state reset below follows these
                ' assignments, so any change flag raised through LinkedIdChanged here is cleared
                ' again.
                If Not mArticle Is Nothing Then mArticle.ID = mArticleId
                If Not mArticleGroup2 Is Nothing Then mArticleGroup2.ID = mArticleGroup2Id
                MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Unchanged)
                MyBase.SetIsChanged(False)
                ValidateMe()
                MyBase.OnIdChanged()
                MyBase.OnPropertyChange(String.Empty)

                Return True
            Else
                ' No row found: the reader is closed whatever closeReader says, and False tells
                ' the caller nothing was loaded.
                .Close()
                Return False
            End If
        End With

    End Function

    Protected Overrides Sub InitMe()
        ' Names the key column the base class uses for this table.
        MyBase.mSqlId = "ArticleAdditionLineId"
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        Dim Sqlcom As SqlClient.SqlCommand

        ' An invalid line is never written; the warning carries the current validation text.
        If IsValid Then
            Sqlcom = SqlCon.CreateCommand

            ' Each link passes both the linked object and the stored id to IsNullIDDB to pick the
            ' value written.
            Sqlcom.Parameters.AddWithValue("ArticleAdditionId", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentId))
            Sqlcom.Parameters.AddWithValue("ArticleId", PELLANOR.ObjectBase.IsNullIDDB(mArticle, mArticleId))
            Sqlcom.Parameters.AddWithValue("ArticleGroup2Id", PELLANOR.ObjectBase.IsNullIDDB(mArticleGroup2, mArticleGroup2Id))
            Sqlcom.Parameters.AddWithValue("Price", mPrice)
            ' Enum values are written as integers, from NotUsed 0 up to SetAsMainArticlePrice 3.
            Sqlcom.Parameters.AddWithValue("PriceType", mPriceType)
            Sqlcom.Parameters.AddWithValue("Count", mCount)
            Sqlcom.Parameters.AddWithValue("ApplyFactor", mApplyFactor)

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' An id of 0 means a new row: the insert returns the new key through output inserted,
            ' which is stored in mID and announced; otherwise the existing row is updated by its
            ' key.
            If mID = 0 Then
                Sqlcom.CommandText = "Insert into ArticleAdditionLines (ArticleAdditionId, ArticleId, ArticleGroup2Id, Price, PriceType, Count, ApplyFactor) output inserted.ArticleAdditionLineId values (@ArticleAdditionId, @ArticleId, @ArticleGroup2Id, @Price, @PriceType, @Count, @ApplyFactor)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(Sqlcom.ExecuteScalar))
                MyBase.OnIdChanged()
            Else
                Sqlcom.Parameters.AddWithValue("ArticleAdditionLineId", mID)
                Sqlcom.CommandText = "Update ArticleAdditionLines set ArticleAdditionId=@ArticleAdditionId, ArticleId=@ArticleId, ArticleGroup2Id=@ArticleGroup2Id, Price=@Price, PriceType=@PriceType, Count=@Count, ApplyFactor=@ApplyFactor where ArticleAdditionLineId=@ArticleAdditionLineId"
                Sqlcom.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Varetilleggslinjen er ikke gyldig: " & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        Dim newError As String

        ' Example: article id 0 with group id 7 passes; both 0 fails with the message asking for
        ' an article or a group.
        If PELLANOR.ObjectBase.ISNullID(mArticle, mArticleId) = 0 AndAlso PELLANOR.ObjectBase.ISNullID(mArticleGroup2, mArticleGroup2Id) = 0 Then
            newError = "Du må angi enten vare eller varegruppe."
            MyBase.SetIsValid(False)
        Else
            newError = String.Empty
            MyBase.SetIsValid(True)
        End If

        ' Under VB string comparison Nothing equals an empty string, so the first passing
        ' validation raises no Error notification.
        If newError <> mError Then
            mError = newError
            MyBase.OnPropertyChange("Error")
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; all validation text goes through Error.
            Return String.Empty
        End Get
    End Property

    Public Overloads Function fill(ByRef Sqlreader As System.Data.SqlClient.SqlDataReader, ByVal parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' Builds the filter from the parent's id, e.g. parent ID 15 gives "ArticleAdditionId=15".
        Return Fill(Sqlreader, "ArticleAdditionId=" & parent.ID)
    End Function

    <System.ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum PriceTypeEnum
        NotUsed
        Normal
        AddToMainArticlePrice
        SetAsMainArticlePrice
    End Enum
End Class
