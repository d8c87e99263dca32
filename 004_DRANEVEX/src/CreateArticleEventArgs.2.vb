''' <summary>
''' Holds a search string fixed at construction and an Article that can be set and read back at any
''' time afterwards.
''' </summary>
Public Class CreateArticleEventArgs

    Private mArticle As Article
    Private mSearchString As String

    ''' <summary>
    ''' With this constructor SearchString stays Nothing, and it has no setter to change it later.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(SearchString As String)
        mSearchString = searchString
    End Sub
    Public Property Article As Article
        Get
            Return mArticle
        End Get
        Set(value As Article)
            mArticle = value
        End Set
    End Property
    Public ReadOnly Property SearchString As String
        Get
            Return mSearchString
        End Get
    End Property

End Class
