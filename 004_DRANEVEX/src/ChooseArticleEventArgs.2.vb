' Carries a list of candidate articles to a handler that picks from it. The handler writes back
' through Article, SelectionType, SelectedCounts and Message. The constructor only stores the list
' it is given, and Articles can replace it later.
Imports PELLANOR

Public Class ChooseArticleEventArgs
    Private mArticles As SmartList(Of Article)
    Private mArticle As Article

    Public Sub New(Articles As SmartList(Of Article))
        Me.mArticles = Articles
    End Sub

    Public Enum SelectionTypeEnum
        Normal
        Required
        Multi
    End Enum
    Public Property SelectionType As SelectionTypeEnum
    ''' <summary>
    ''' This property has no initializer, so it stays Nothing until a caller assigns a dictionary.
    ''' </summary>
    Public Property SelectedCounts As Dictionary(Of Article, Integer)
    Public Property Articles() As SmartList(Of Article)
        Get
            Return Me.mArticles
        End Get
        Set(value As SmartList(Of Article))
            Me.mArticles = value
        End Set
    End Property

    Public Property Article() As Article
        Get
            Return Me.mArticle
        End Get
        Set(value As Article)
            Me.mArticle = value
        End Set
    End Property

    Public Property Message As String
End Class
