' Pairs a search string, fixed once at construction, with an article that stays Nothing until
' someone assigns it through the writable Article property.
Public Class CreateArticleEventArgs
    Private mArticle As Article
    Private mSearchString As String
    ''' <summary>
    ''' With this constructor SearchString stays Nothing, because no other member ever sets it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(SearchString As String)
        mSearchString = SearchString
    End Sub
    ''' <summary>
    ''' Retrieves or sets the Article
    ''' </summary>
    Public Property Article As Article
        Get
            Return mArticle
        End Get
        Set(ByVal value As Article)
            mArticle = value
        End Set
    End Property

    ''' <summary>
    ''' Hämtar söksträngen.
    ''' </summary>
    Public ReadOnly Property SearchString As String
        Get
            Return mSearchString
        End Get
    End Property

End Class
