' Links an employee to an article by their ids; its own Id may be Nothing.
Namespace WaiterApp.Models
Public Class FavouriteArticle
    Public Property Id As Integer?
    Public Property EmployeeId As Integer
    Public Property ArticleId As Integer
End Class
End Namespace
