' Event data for picking a size/colour of Article. SizeColorID and Count hold the main choice, and
' AdditionalSizeColors can carry further variants as SizeColorCount rows, each with its own count.
Imports PELLANOR

Public Class ChooseSizeColorEventArgs

    Private mSizeColorID As Integer
    Private mArticle As Article

    Public Property SizeColorID() As Integer
        Get
            Return mSizeColorID
        End Get
        Set(ByVal value As Integer)
            mSizeColorID = value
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

    Public Property Count As Decimal

    ''' <summary>
    ''' Not created here, so it stays Nothing until a handler assigns a list.
    ''' </summary>
    Public Property AdditionalSizeColors As Generic.List(Of SizeColorCount)

End Class
