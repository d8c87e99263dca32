' Event data for picking an article from the candidate Articles list. The handler writes back the
' chosen Article, or per-article counts in SelectedCounts. SelectionType and Message travel with
' the request for the handler to read.
Imports PELLANOR

Public Class ChooseArticleEventArgs
    Private mArticles As SmartList(Of Article)
    Private mArticle As Article

    Public Sub New(ByVal Articles As SmartList(Of Article))
        mArticles = Articles
    End Sub

    ''' <summary>
    ''' Set to SelectionTypeEnum.Required, if valid article must be selected
    ''' </summary>
    Public Property SelectionType As SelectionTypeEnum

    Public Enum SelectionTypeEnum
        Normal
        Required
        Multi
    End Enum

    ''' <summary>
    ''' Starts as Nothing; nothing here creates the dictionary, so whoever fills it must assign one
    ''' first.
    ''' </summary>
    Public Property SelectedCounts As Dictionary(Of Article, Integer)

    Public Property Articles() As SmartList(Of Article)
        Get
            Return mArticles
        End Get
        Set(ByVal value As SmartList(Of Article))
            mArticles = value
        End Set
    End Property

    Public Property Article() As Article
        Get
            Return mArticle
        End Get
        Set(ByVal value As Article)
            mArticle = value
        End Set
    End Property

    Public Property Message As String

End Class
