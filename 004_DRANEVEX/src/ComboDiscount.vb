Imports System.Data.SqlClient
Imports PELLANOR

''' <summary>
''' A combo discount (table ComboDiscounts): when an order holds Count units of the combo's
''' articles (table ComboDiscountArticles), each at a discount of at most DiscountLimit, the order
''' gets a line of the combo's discount Article named Name, worth Amount by DiscountType
''' (Order.RecalculateComboDiscounts). The combos are read once and kept until SetToRefresh.
''' </summary>
Public Class ComboDiscount
    Private Shared mCombos As List(Of ComboDiscount)
    Private Shared ReadOnly mLock As New Object

    Private mArticleID As Integer
    Private mArticle As Article
    Private ReadOnly mArticleIDs As New HashSet(Of Integer)

    Public Property Name As String
    Public Property Count As Decimal
    Public Property DiscountLimit As Decimal
    Public Property DiscountType As DiscountTypeEnum
    Public Property Amount As Decimal

    ''' <summary>
    ''' The article of the discount line.
    ''' </summary>
    Public ReadOnly Property Article As Article
        Get
            If mArticle Is Nothing Then mArticle = New Article(mArticleID)
            Return mArticle
        End Get
    End Property

    ''' <summary>
    ''' Makes the next use read the combos again (after an order is cleared, so changed combos are
    ''' seen).
    ''' </summary>
    Public Shared Sub SetToRefresh()
        mCombos = Nothing
    End Sub

    Public Shared Function GetCombos() As List(Of ComboDiscount)
        Dim Combos As List(Of ComboDiscount) = mCombos
        If Combos Is Nothing Then
            SyncLock mLock
                Combos = New List(Of ComboDiscount)
                Dim ByID As New Dictionary(Of Integer, ComboDiscount)
                Using Con As New SqlConnection(Database.CurrentDatabase)
                    Dim Cmd As SqlCommand = Con.CreateCommand
                    Cmd.CommandText = "select ComboDiscountID, Name, ArticleID, [Count], DiscountLimit, DiscountType, Amount from ComboDiscounts"
                    Con.Open()
                    Using Reader As SqlDataReader = Cmd.ExecuteReader
                        While Reader.Read
                            Dim c As New ComboDiscount With {.Name = ObjectBase.IsNull(Reader(1), String.Empty), .mArticleID = ObjectBase.IsNull(Reader(2), 0),
                                .Count = ObjectBase.IsNull(Reader(3), 0D), .DiscountLimit = ObjectBase.IsNull(Reader(4), 0D),
                                .DiscountType = CType(ObjectBase.IsNull(Reader(5), 0), DiscountTypeEnum), .Amount = ObjectBase.IsNull(Reader(6), 0D)}
                            ByID.Add(Reader.GetInt32(0), c)
                            Combos.Add(c)
                        End While
                    End Using
                    Cmd.CommandText = "select ComboDiscountID, ArticleID from ComboDiscountArticles"
                    Using Reader As SqlDataReader = Cmd.ExecuteReader
                        While Reader.Read
                            If ByID.ContainsKey(Reader.GetInt32(0)) Then ByID(Reader.GetInt32(0)).mArticleIDs.Add(Reader.GetInt32(1))
                        End While
                    End Using
                End Using
                mCombos = Combos
            End SyncLock
        End If
        Return Combos
    End Function

    ''' <summary>
    ''' True when the article is part of some combo.
    ''' </summary>
    Public Shared Function ArticleExists(ByVal ArticleID As Integer) As Boolean
        Return GetCombos().Exists(Function(c) c.mArticleIDs.Contains(ArticleID))
    End Function

    ''' <summary>
    ''' True when the article is the discount article of some combo (its lines are discount lines).
    ''' </summary>
    Public Shared Function ComboDiscountExists(ByVal Article As Article) As Boolean
        Return Article IsNot Nothing AndAlso GetCombos().Exists(Function(c) c.mArticleID = Article.ID)
    End Function

    ''' <summary>
    ''' True when the article is part of this combo.
    ''' </summary>
    Public Shared Function ComboExists(ByVal Combo As ComboDiscount, ByVal Article As Article) As Boolean
        Return Article IsNot Nothing AndAlso Combo.mArticleIDs.Contains(Article.ID)
    End Function
End Class
