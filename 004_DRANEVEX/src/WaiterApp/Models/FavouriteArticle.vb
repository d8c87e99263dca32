' Links one employee ID to one article ID, with an optional Id of its own.
Namespace WaiterApp.Models
Public Class FavouriteArticle
    Public Property Id As Integer?
    Public Property EmployeeId As Integer
    Public Property ArticleId As Integer
End Class
End Namespace
